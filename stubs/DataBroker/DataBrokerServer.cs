// Stand-in for the maker's data broker ("Insight"), which cannot be had here. Over HTTPS on 127.0.0.1 (noting the
// client certificates it is shown) it serves:
//  - a SignalR 2 hub endpoint (negotiate / connect over server-sent events / start / send / abort) with the hub
//    "InsightHub": JoinGroup(serverId), Heartbeat(serverId) answered by HeartbeatResponse(serverId), Version(info);
//    the broker calls the clients of a server id through Call(...);
//  - api/version, sources/SourceData (pages of a source's data, put together per request id),
//    sources/PostBlob/ and sources/ClientConnected.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using StandInCertificates;

namespace DataBroker
{
    public class SourcePost
    {
        public string Source;
        public string ServerId;
        public readonly SortedDictionary<int, string> Pages = new SortedDictionary<int, string>();
        public bool Finished;
        public string Text { get { lock (Pages) return string.Concat(Pages.Values); } }
    }

    public class DataBrokerServer : IDisposable
    {
        private class HubClient
        {
            public string ConnectionId;
            public string ServerId;
            public TlsRequest Stream;
            public int Cursor;
        }

        private readonly TlsHttpServer _server;
        private readonly ConcurrentDictionary<string, HubClient> _clients = new ConcurrentDictionary<string, HubClient>();

        public string Address => "127.0.0.1";
        public int Port => _server.Port;
        public bool AnswerHeartbeats { get; set; } = true;
        public int Heartbeats;
        public int Joins;
        public ConcurrentDictionary<string, string> Groups { get; } = new ConcurrentDictionary<string, string>();
        public ConcurrentDictionary<string, SourcePost> Posts { get; } = new ConcurrentDictionary<string, SourcePost>();
        public ConcurrentDictionary<string, JObject> Blobs { get; } = new ConcurrentDictionary<string, JObject>();
        public ConcurrentDictionary<string, JObject> Versions { get; } = new ConcurrentDictionary<string, JObject>();
        public ConcurrentDictionary<string, string> ClientStatus { get; } = new ConcurrentDictionary<string, string>();
        public ConcurrentDictionary<string, string> ClientCertificates { get; } = new ConcurrentDictionary<string, string>();
        public System.Security.Cryptography.X509Certificates.X509Certificate2 Certificate { get; } = SelfSignedCertificate.Create("127.0.0.1");

        public DataBrokerServer(int port = 0)
        {
            _server = new TlsHttpServer(Certificate, port, Handle);
        }

        /// <summary>Calls a client method on every hub connection that joined the group of <paramref name="serverId"/>.</summary>
        public int Call(string serverId, string method, params object[] args)
        {
            var targets = _clients.Values.Where(c => Groups.TryGetValue(c.ConnectionId, out var group) && group == serverId).ToList();
            foreach (var client in targets)
                Push(client, new JObject { ["H"] = "InsightHub", ["M"] = method, ["A"] = JArray.FromObject(args) });
            return targets.Count;
        }

        private void Push(HubClient client, JObject message, bool initialize = false)
        {
            lock (client)
            {
                var envelope = new JObject { ["C"] = "d-" + (++client.Cursor), ["M"] = message == null ? new JArray() : new JArray(message) };
                if (initialize) envelope["S"] = 1;
                try { client.Stream.WriteChunk("data: " + envelope.ToString(Formatting.None) + "\n\n"); }
                catch (Exception) { Drop(client.ConnectionId); }
            }
        }

        private void Drop(string connectionId)
        {
            if (_clients.TryRemove(connectionId, out var client))
            {
                Groups.TryRemove(connectionId, out _);
                try { client.Stream.Stream.Dispose(); } catch (Exception) { }
            }
        }

        private Task Handle(TlsRequest request)
        {
            if (request.ClientCertificate != null)
                ClientCertificates[request.ClientCertificate.GetCertHashString()] = request.ClientCertificate.Subject;
            var path = request.Path.TrimEnd('/');
            var last = path.Substring(path.LastIndexOf('/') + 1);
            if (path.Contains("/signalr"))
                HandleSignalR(request, last);
            else if (path == "/api/version")
                request.Answer(200, "application/json", "\"stand-in 1.0\"");
            else if (path == "/sources/SourceData")
                HandleSourceData(request);
            else if (path == "/sources/PostBlob")
            {
                var blob = JObject.Parse(request.BodyText);
                Blobs[(string)blob["Id"]] = blob;
                request.Answer(200, "application/json", "");
            }
            else if (path == "/sources/ClientConnected")
            {
                ClientStatus[request.Query["serverID"] ?? ""] = request.BodyText;
                request.Answer(200, "application/json", "");
            }
            else
                request.Answer(404, "text/plain", "Not found");
            return Task.CompletedTask;
        }

        private void HandleSourceData(TlsRequest request)
        {
            var requestId = request.Query["requestid"] ?? "";
            var post = Posts.GetOrAdd(requestId, _ => new SourcePost { Source = request.Query["source"], ServerId = request.Query["serverID"] });
            lock (post.Pages)
                post.Pages[int.Parse(request.Query["page"])] = request.BodyText;
            post.Finished = request.Query["finished"] == "true";
            request.Answer(200, "application/json", "");
        }

        private void HandleSignalR(TlsRequest request, string action)
        {
            var token = request.Query["connectionToken"] ?? "";
            switch (action)
            {
                case "negotiate":
                    var id = Guid.NewGuid().ToString();
                    request.Answer(200, "application/json", new JObject
                    {
                        ["Url"] = request.Path.Substring(0, request.Path.LastIndexOf('/')),
                        ["ConnectionToken"] = id, ["ConnectionId"] = id,
                        ["KeepAliveTimeout"] = null, ["DisconnectTimeout"] = 30.0, ["ConnectionTimeout"] = 110.0,
                        ["TryWebSockets"] = false, ["ProtocolVersion"] = request.Query["clientProtocol"],
                        ["TransportConnectTimeout"] = 5.0, ["LongPollDelay"] = 0.0
                    }.ToString());
                    break;
                case "connect":
                case "reconnect":
                    if (request.Query["transport"] != "serverSentEvents")
                    {
                        request.Answer(400, "text/plain", "Only server-sent events are served");
                        break;
                    }
                    var client = new HubClient { ConnectionId = token, ServerId = request.Query["serverid"], Stream = request };
                    _clients[token] = client;
                    request.BeginStream("text/event-stream");
                    lock (client) request.WriteChunk("data: initialized\n\n");
                    Push(client, null, initialize: action == "connect");
                    break;
                case "start":
                    request.Answer(200, "application/json", "{\"Response\":\"started\"}");
                    break;
                case "ping":
                    request.Answer(200, "application/json", "{\"Response\":\"pong\"}");
                    break;
                case "abort":
                    Drop(token);
                    request.Answer(200, "application/json", "");
                    break;
                case "send":
                    var invocation = JObject.Parse(HttpUtility.ParseQueryString(request.BodyText)["data"]);
                    request.Answer(200, "application/json", Invoke(token, invocation).ToString(Formatting.None));
                    break;
                default:
                    request.Answer(404, "text/plain", "Not found");
                    break;
            }
        }

        /// <summary>The hub's server methods, called by a client.</summary>
        private JObject Invoke(string connectionId, JObject invocation)
        {
            var args = (JArray)invocation["A"];
            var answer = new JObject { ["I"] = invocation["I"] };
            switch (((string)invocation["M"]).ToLowerInvariant())
            {
                case "joingroup":
                    Groups[connectionId] = (string)args[0];
                    Interlocked.Increment(ref Joins);
                    answer["R"] = (string)args[0];
                    break;
                case "heartbeat":
                    Interlocked.Increment(ref Heartbeats);
                    if (AnswerHeartbeats && _clients.TryGetValue(connectionId, out var client))
                        Task.Run(() => Push(client, new JObject { ["H"] = "InsightHub", ["M"] = "HeartbeatResponse", ["A"] = new JArray(args[0]) }));
                    break;
                case "version":
                    var info = (JObject)args[0];
                    Versions[(string)info["ServerID"] ?? ""] = info;
                    break;
                default:
                    answer["E"] = $"'{invocation["M"]}' method could not be resolved.";
                    break;
            }
            return answer;
        }

        public void Dispose()
        {
            _server.Dispose();
            foreach (var id in _clients.Keys.ToList()) Drop(id);
        }
    }
}
