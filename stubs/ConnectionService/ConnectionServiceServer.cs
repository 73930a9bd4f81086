// Stand-in for the maker's cloud connection service, which cannot be had. Over HTTPS on 127.0.0.1 (TlsHttpServer of
// the data broker stand-in) it serves:
//  - the legacy SignalR 2 hub "ConnectionHub" at signalr/hubs (negotiate / connect over server-sent events / start /
//    send / abort), noting each connection's licensekey, version and token; the hub's server methods Heartbeat
//    (answered by HeartbeatResponse), ServerEvent (JSON) and ServerEventWithHeader (chunks: "HEADER", Int32 header
//    length, header JSON, part of the gzipped event), put back together; Request(...) calls a route on the server;
//  - api/response/ok|error/{connectionId}: the server's replies to those requests;
//  - the device API of the cloud device SDK (see stubs/TaltetraDeviceClient/Client.cs): messages queued for a device
//    with Queue(...), its legacy responses and server events.
using System;
using System.Collections.Concurrent;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Web;
using DataBroker;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ConnectionService
{
    public class HubConnection : SignalRConnection
    {
        public string LicenseKey, Version, Token;
    }

    public class Reply
    {
        public string Kind, ConnectionId;
        public JObject Body;
    }

    public class ConnectionServiceServer : SignalRHubServer<HubConnection>
    {
        private readonly ConcurrentDictionary<string, ConcurrentDictionary<int, byte[]>> _chunks = new ConcurrentDictionary<string, ConcurrentDictionary<int, byte[]>>();

        public string Url => $"https://127.0.0.1:{Port}/";
        public bool AnswerHeartbeats { get; set; } = true;
        public ConcurrentQueue<string> Heartbeats { get; } = new ConcurrentQueue<string>();
        public ConcurrentQueue<JObject> ServerEvents { get; } = new ConcurrentQueue<JObject>();
        public ConcurrentQueue<Reply> Replies { get; } = new ConcurrentQueue<Reply>();
        public ConcurrentDictionary<string, ConcurrentQueue<JObject>> DeviceQueues { get; } = new ConcurrentDictionary<string, ConcurrentQueue<JObject>>();
        public ConcurrentQueue<JObject> DeviceResponses { get; } = new ConcurrentQueue<JObject>();
        public ConcurrentQueue<JObject> DeviceServerEvents { get; } = new ConcurrentQueue<JObject>();
        public ConcurrentQueue<string> DeviceTokens { get; } = new ConcurrentQueue<string>();

        public ConnectionServiceServer(int port = 0) : base(port)
        {
        }

        /// <summary>Sends a request for a route, with its id and parameters, to every hub connection.</summary>
        public int Request(string route, params object[] args)
        {
            var open = Connections.Values.Where(c => c.Stream != null).ToList();
            foreach (var connection in open)
                Push(connection, new JObject { ["H"] = "ConnectionHub", ["M"] = route, ["A"] = JArray.FromObject(args) });
            return open.Count;
        }

        /// <summary>Queues a message (legacyRequest, permissionsState, permissionsMapping) for a device.</summary>
        public void Queue(string deviceId, JObject message) =>
            DeviceQueues.GetOrAdd(deviceId, _ => new ConcurrentQueue<JObject>()).Enqueue(message);

        protected override Task Handle(TlsRequest request)
        {
            var parts = request.Path.Trim('/').Split('/');
            if (parts.Length > 1 && parts[0] == "signalr")
                HandleSignalR(request, parts.Last());
            else if (parts.Length == 4 && parts[0] == "api" && parts[1] == "response")
            {
                Replies.Enqueue(new Reply { Kind = parts[2], ConnectionId = parts[3], Body = JObject.Parse(request.BodyText) });
                request.Answer(200, "application/json", "");
            }
            else if (parts.Length >= 4 && parts[0] == "api" && parts[1] == "devices")
                HandleDevice(request, HttpUtility.UrlDecode(parts[2]), string.Join("/", parts.Skip(3)));
            else
                request.Answer(404, "text/plain", "Not found");
            return Task.CompletedTask;
        }

        private void HandleDevice(TlsRequest request, string deviceId, string action)
        {
            request.Headers.TryGetValue("Authorization", out var token);
            DeviceTokens.Enqueue(token);
            switch (action)
            {
                case "events":
                    var messages = new JArray();
                    if (DeviceQueues.TryGetValue(deviceId, out var queue))
                        while (queue.TryDequeue(out var message)) messages.Add(message);
                    request.Answer(200, "application/json", messages.ToString(Formatting.None));
                    break;
                case "legacy/responses":
                    DeviceResponses.Enqueue(JObject.Parse(request.BodyText));
                    request.Answer(200, "application/json", "");
                    break;
                case "legacy/events":
                    var gzipped = request.Headers.TryGetValue("Content-Encoding", out var encoding) && encoding == "gzip";
                    DeviceServerEvents.Enqueue(JObject.Parse(Encoding.UTF8.GetString(gzipped ? Gunzip(request.Body) : request.Body)));
                    request.Answer(200, "application/json", "");
                    break;
                default:
                    request.Answer(404, "text/plain", "Not found");
                    break;
            }
        }

        protected override HubConnection Negotiate(string connectionId, TlsRequest request)
        {
            request.Headers.TryGetValue("token", out var connectionToken);
            return new HubConnection { ConnectionId = connectionId, LicenseKey = request.Query["licensekey"], Version = request.Query["version"], Token = connectionToken };
        }

        /// <summary>The hub's server methods, called by the server.</summary>
        protected override JObject Invoke(string connectionId, JObject invocation)
        {
            var args = (JArray)invocation["A"];
            var answer = new JObject { ["I"] = invocation["I"] };
            switch (((string)invocation["M"]).ToLowerInvariant())
            {
                case "heartbeat":
                    Heartbeats.Enqueue((string)args[0]);
                    if (AnswerHeartbeats && Connections.TryGetValue(connectionId, out var connection))
                        Task.Run(() => Push(connection, new JObject { ["H"] = "ConnectionHub", ["M"] = "HeartbeatResponse", ["A"] = new JArray(Guid.NewGuid(), args[0]) }));
                    break;
                case "serverevent":
                    ServerEvents.Enqueue(JObject.Parse((string)args[0]));
                    break;
                case "servereventwithheader":
                    AddChunk(Convert.FromBase64String((string)args[0]));
                    break;
                default:
                    answer["E"] = $"'{invocation["M"]}' method could not be resolved.";
                    break;
            }
            return answer;
        }

        private void AddChunk(byte[] message)
        {
            var headerLength = BitConverter.ToInt32(message, 6);
            var header = JObject.Parse(Encoding.UTF8.GetString(message, 10, headerLength));
            var chunks = _chunks.GetOrAdd((string)header["messageid"], _ => new ConcurrentDictionary<int, byte[]>());
            chunks[(int)header["chunk"]] = message.Skip(10 + headerLength).ToArray();
            if (chunks.Count == (int)header["totalchunks"] && _chunks.TryRemove((string)header["messageid"], out _))
            {
                var serverEvent = JObject.Parse(Encoding.UTF8.GetString(Gunzip(chunks.OrderBy(c => c.Key).SelectMany(c => c.Value).ToArray())));
                serverEvent["chunks"] = chunks.Count;
                ServerEvents.Enqueue(serverEvent);
            }
        }

        private static byte[] Gunzip(byte[] bytes)
        {
            using (var zip = new GZipStream(new MemoryStream(bytes), CompressionMode.Decompress))
            using (var plain = new MemoryStream())
            {
                zip.CopyTo(plain);
                return plain.ToArray();
            }
        }
    }
}
