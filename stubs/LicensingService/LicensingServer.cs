// Stand-in for the maker's licensing server (LicencingServiceWebAPIURL): it issues OAuth2 client-credentials tokens
// to the clients it knows (POST /oauth/token) and always refuses a licence web check (POST /api/webcheck).
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using System.Web;
using Newtonsoft.Json.Linq;

namespace LicensingService
{
    public class LicensingServer : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();
        private readonly ConcurrentDictionary<string, DateTime> _tokens = new ConcurrentDictionary<string, DateTime>();
        public ConcurrentDictionary<string, string> Clients { get; } = new ConcurrentDictionary<string, string>();
        public string Url { get; }

        public LicensingServer(int port = 0)
        {
            if (port == 0)
            {
                var probe = new TcpListener(IPAddress.Loopback, 0);
                probe.Start();
                port = ((IPEndPoint)probe.LocalEndpoint).Port;
                probe.Stop();
            }
            Url = "http://127.0.0.1:" + port;
            _listener.Prefixes.Add(Url + "/");
        }

        public LicensingServer Start()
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
                try
                {
                    string body;
                    using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                        body = reader.ReadToEnd();
                    var (status, answer) = context.Request.HttpMethod != "POST" ? (405, new JObject())
                        : context.Request.Url.AbsolutePath == "/oauth/token" ? Token(context.Request.Headers["Authorization"], body)
                        : context.Request.Url.AbsolutePath == "/api/webcheck" ? WebCheck(context.Request.Headers["Authorization"], body)
                        : (404, new JObject());
                    Write(context.Response, status, answer);
                }
                catch (Exception e) { Write(context.Response, 400, new JObject { ["error"] = "invalid_request", ["error_description"] = e.Message }); }
            }
        }

        private static void Write(HttpListenerResponse response, int status, JObject answer)
        {
            var bytes = Encoding.UTF8.GetBytes(answer.ToString());
            response.StatusCode = status;
            response.ContentType = "application/json";
            response.OutputStream.Write(bytes, 0, bytes.Length);
            response.Close();
        }

        private (int, JObject) Token(string authorization, string body)
        {
            if (HttpUtility.ParseQueryString(body)["grant_type"] != "client_credentials")
                return (400, new JObject { ["error"] = "unsupported_grant_type" });
            if (authorization == null || !authorization.StartsWith("Basic "))
                return (401, new JObject { ["error"] = "invalid_client" });
            var credentials = Encoding.UTF8.GetString(Convert.FromBase64String(authorization.Substring(6))).Split(new[] { ':' }, 2);
            if (credentials.Length != 2 || !Clients.TryGetValue(credentials[0], out var secret) || secret != credentials[1])
                return (401, new JObject { ["error"] = "invalid_client" });
            var token = Guid.NewGuid().ToString("N");
            _tokens[token] = DateTime.UtcNow.AddHours(1);
            return (200, new JObject { ["access_token"] = token, ["token_type"] = "bearer", ["expires_in"] = 3600 });
        }

        private (int, JObject) WebCheck(string authorization, string body)
        {
            var token = authorization != null && authorization.StartsWith("Bearer ") ? authorization.Substring(7) : "";
            if (!_tokens.TryGetValue(token, out var expires) || expires < DateTime.UtcNow)
                return (401, new JObject { ["error"] = "invalid_token" });
            return (200, Refusal((string)JObject.Parse(body)["licenceKey"]));
        }

        /// <summary>The answer of this stand-in to every licence check: refused.</summary>
        public static JObject Refusal(string licenceKey) => new JObject
        {
            ["status"] = "Refused",
            ["failure"] = new JObject { ["code"] = "LicenceRefused", ["message"] = $"Licence '{licenceKey}' is not valid on this licensing server." }
        };

        public void Dispose() => _listener.Close();
    }
}
