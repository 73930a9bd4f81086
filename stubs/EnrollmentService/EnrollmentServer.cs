// Stand-in for the maker's cloud Enrollment Service (GET {base}/{deviceId} with x-org-key / x-app-key headers),
// which cannot be had here. It keeps a table of enrolled devices and answers from it on 127.0.0.1.
using System;
using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;

namespace EnrollmentService
{
    public class EnrollmentServer : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();
        private readonly string _sharedSecret;
        public ConcurrentDictionary<string, string> Enrollments { get; } = new ConcurrentDictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        public string BaseUrl { get; }

        public EnrollmentServer(string sharedSecret, int port = 0)
        {
            _sharedSecret = sharedSecret;
            if (port == 0)
            {
                var probe = new TcpListener(IPAddress.Loopback, 0);
                probe.Start();
                port = ((IPEndPoint)probe.LocalEndpoint).Port;
                probe.Stop();
            }
            BaseUrl = $"http://127.0.0.1:{port}/enrollment/";
            _listener.Prefixes.Add(BaseUrl);
        }

        public EnrollmentServer Start()
        {
            _listener.Start();
            Task.Run(Loop);
            return this;
        }

        private async Task Loop()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                try { context = await _listener.GetContextAsync(); }
                catch (Exception) { return; }
                try { Answer(context); }
                catch (Exception) { context.Response.StatusCode = 500; }
                context.Response.Close();
            }
        }

        private void Answer(HttpListenerContext context)
        {
            var request = context.Request;
            if (request.HttpMethod != "GET" || request.Headers["x-app-key"] != _sharedSecret)
            {
                context.Response.StatusCode = request.HttpMethod != "GET" ? 405 : 401;
                return;
            }
            var deviceId = Uri.UnescapeDataString(request.Url.AbsolutePath.Substring(new Uri(BaseUrl).AbsolutePath.Length)).Trim('/');
            var orgKey = request.Headers["x-org-key"];
            JObject result;
            if (Enrollments.TryGetValue(deviceId, out var enrolledOrg) && string.Equals(enrolledOrg, orgKey, StringComparison.OrdinalIgnoreCase))
                result = new JObject { ["Success"] = true, ["Data"] = new JObject { ["DeviceId"] = deviceId, ["OrgKey"] = enrolledOrg } };
            else
                result = new JObject { ["Success"] = false, ["Message"] = $"Device '{deviceId}' is not enrolled in organisation '{orgKey}'" };
            var body = Encoding.UTF8.GetBytes(new JObject { ["result"] = result }.ToString());
            context.Response.ContentType = "application/json";
            context.Response.OutputStream.Write(body, 0, body.Length);
        }

        public void Dispose() => _listener.Close();
    }
}
