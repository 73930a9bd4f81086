// Stand-in for the maker's download service: serves the files under a folder laid out as ROOT/<version>/<file>.
// POST /licence/versions lists the files of the versions from the one asked for on, POST /api/download sends one
// file by id, POST /licence/checkin refuses the licence (the licensing side of this stand-in always refuses).
// Every request must carry a known clientId / clientSecret.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;

namespace DownloadService
{
    public class DownloadServer : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();
        private readonly string _root;
        private int _downloadRequests;
        public ConcurrentDictionary<string, string> Clients { get; } = new ConcurrentDictionary<string, string>();
        public string Url { get; }
        public int DownloadRequests => _downloadRequests;

        public DownloadServer(string root, int port = 0)
        {
            _root = root;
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

        public DownloadServer Start()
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
                catch (Exception e) { WriteJson(context.Response, 400, new JObject { ["message"] = e.Message }); }
            }
        }

        private void Answer(HttpListenerContext context)
        {
            JObject request;
            using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                request = JObject.Parse(reader.ReadToEnd());
            if (context.Request.HttpMethod != "POST")
            {
                WriteJson(context.Response, 405, new JObject());
                return;
            }
            if (!Clients.TryGetValue((string)request["clientId"] ?? "", out var secret) || secret != (string)request["clientSecret"])
            {
                WriteJson(context.Response, 401, new JObject { ["message"] = "Unknown client" });
                return;
            }
            switch (context.Request.Url.AbsolutePath)
            {
                case "/licence/checkin":
                    WriteJson(context.Response, 200, new JObject
                    {
                        ["status"] = "Refused",
                        ["failure"] = new JObject { ["code"] = "LicenceRefused", ["message"] = $"Licence '{request["webcheckRequestModel"]?["licenceKey"]}' is not valid on this licensing server." }
                    });
                    break;
                case "/licence/versions":
                    var from = (int)request["version"];
                    var versions = new JArray(Files().Where(f => f.version >= from).GroupBy(f => f.version).Select(g => new JObject
                    {
                        ["files"] = new JArray(g.Select(f => new JObject
                        {
                            ["fildId"] = f.id, ["fileName"] = Path.GetFileName(f.path), ["fileDescription"] = "",
                            ["versionNumber"] = f.version, ["versionText"] = f.version.ToString()
                        }))
                    }));
                    WriteJson(context.Response, 200, new JObject { ["versions"] = versions });
                    break;
                case "/api/download":
                    Interlocked.Increment(ref _downloadRequests);
                    var file = Files().FirstOrDefault(f => f.id == (int)request["fileId"]);
                    if (file.path == null)
                    {
                        WriteJson(context.Response, 404, new JObject { ["message"] = "No such file" });
                        break;
                    }
                    var bytes = File.ReadAllBytes(file.path);
                    context.Response.ContentType = "application/octet-stream";
                    context.Response.AddHeader("Content-Disposition", $"attachment; filename=\"{Path.GetFileName(file.path)}\"");
                    context.Response.ContentLength64 = bytes.Length;
                    context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                    context.Response.Close();
                    break;
                default:
                    WriteJson(context.Response, 404, new JObject());
                    break;
            }
        }

        /// <summary>The files under the root, numbered from 1 in version then name order.</summary>
        private List<(int id, int version, string path)> Files()
        {
            var versions = Directory.GetDirectories(_root)
                .Select(d => (ok: int.TryParse(Path.GetFileName(d), out var v), version: v, dir: d))
                .Where(v => v.ok).OrderBy(v => v.version);
            var files = versions.SelectMany(v => Directory.GetFiles(v.dir).OrderBy(f => f, StringComparer.Ordinal).Select(f => (v.version, f))).ToList();
            return files.Select((f, i) => (i + 1, f.version, f.f)).ToList();
        }

        private static void WriteJson(HttpListenerResponse response, int status, JObject answer)
        {
            var bytes = Encoding.UTF8.GetBytes(answer.ToString());
            response.StatusCode = status;
            response.ContentType = "application/json";
            response.OutputStream.Write(bytes, 0, bytes.Length);
            response.Close();
        }

        public void Dispose() => _listener.Close();
    }
}
