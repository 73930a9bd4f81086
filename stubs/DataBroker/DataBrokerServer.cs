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
using Newtonsoft.Json.Linq;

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

    public class DataBrokerServer : SignalRHubServer<SignalRConnection>
    {
        public string Address => "127.0.0.1";
        public bool AnswerHeartbeats { get; set; } = true;
        public int Heartbeats;
        public int Joins;
        public ConcurrentDictionary<string, string> Groups { get; } = new ConcurrentDictionary<string, string>();
        public ConcurrentDictionary<string, SourcePost> Posts { get; } = new ConcurrentDictionary<string, SourcePost>();
        public ConcurrentDictionary<string, JObject> Blobs { get; } = new ConcurrentDictionary<string, JObject>();
        public ConcurrentDictionary<string, JObject> Versions { get; } = new ConcurrentDictionary<string, JObject>();
        public ConcurrentDictionary<string, string> ClientStatus { get; } = new ConcurrentDictionary<string, string>();
        public ConcurrentDictionary<string, string> ClientCertificates { get; } = new ConcurrentDictionary<string, string>();

        public DataBrokerServer(int port = 0) : base(port)
        {
        }

        /// <summary>Calls a client method on every hub connection that joined the group of <paramref name="serverId"/>.</summary>
        public int Call(string serverId, string method, params object[] args)
        {
            var targets = Connections.Values.Where(c => Groups.TryGetValue(c.ConnectionId, out var group) && group == serverId).ToList();
            foreach (var client in targets)
                Push(client, new JObject { ["H"] = "InsightHub", ["M"] = method, ["A"] = JArray.FromObject(args) });
            return targets.Count;
        }

        protected override void Drop(string connectionId)
        {
            base.Drop(connectionId);
            Groups.TryRemove(connectionId, out _);
        }

        protected override Task Handle(TlsRequest request)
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

        protected override JObject Invoke(string connectionId, JObject invocation)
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
                    if (AnswerHeartbeats && Connections.TryGetValue(connectionId, out var client))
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
    }
}
