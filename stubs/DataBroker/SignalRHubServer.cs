// Part of the data broker stand-in, shared with the connection service stand-in: an HTTPS server on 127.0.0.1
// (TlsHttpServer) with the server side of a legacy SignalR 2 hub over server-sent events (negotiate / connect /
// reconnect / start / ping / abort / send); each stand-in answers its own routes and hub methods.
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;
using System.Web;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using StandInCertificates;

namespace DataBroker
{
    public class SignalRConnection
    {
        public string ConnectionId;
        public TlsRequest Stream;
        public int Cursor;
    }

    public abstract class SignalRHubServer<TConnection> : IDisposable where TConnection : SignalRConnection, new()
    {
        private readonly TlsHttpServer _server;

        protected SignalRHubServer(int port)
        {
            _server = new TlsHttpServer(Certificate, port, Handle);
        }

        public X509Certificate2 Certificate { get; } = SelfSignedCertificate.Create("127.0.0.1");
        public int Port => _server.Port;
        public ConcurrentDictionary<string, TConnection> Connections { get; } = new ConcurrentDictionary<string, TConnection>();

        protected abstract Task Handle(TlsRequest request);

        /// <summary>The hub's server methods, called by a client.</summary>
        protected abstract JObject Invoke(string connectionId, JObject invocation);

        protected virtual TConnection Negotiate(string connectionId, TlsRequest request) => new TConnection { ConnectionId = connectionId };

        protected void Push(TConnection connection, JObject message, bool initialize = false)
        {
            lock (connection)
            {
                var envelope = new JObject { ["C"] = "d-" + (++connection.Cursor), ["M"] = message == null ? new JArray() : new JArray(message) };
                if (initialize) envelope["S"] = 1;
                try { connection.Stream.WriteChunk("data: " + envelope.ToString(Formatting.None) + "\n\n"); }
                catch (Exception) { Drop(connection.ConnectionId); }
            }
        }

        protected virtual void Drop(string connectionId)
        {
            if (Connections.TryGetValue(connectionId, out var connection) && connection.Stream != null)
            {
                try { connection.Stream.Stream.Dispose(); } catch (Exception) { }
                connection.Stream = null;
            }
        }

        protected void HandleSignalR(TlsRequest request, string action)
        {
            var token = request.Query["connectionToken"] ?? "";
            switch (action)
            {
                case "negotiate":
                    var id = Guid.NewGuid().ToString();
                    Connections[id] = Negotiate(id, request);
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
                    if (request.Query["transport"] != "serverSentEvents" || !Connections.TryGetValue(token, out var connection))
                    {
                        request.Answer(400, "text/plain", "Only server-sent events of a negotiated connection are served");
                        break;
                    }
                    connection.Stream = request;
                    request.BeginStream("text/event-stream");
                    lock (connection) request.WriteChunk("data: initialized\n\n");
                    Push(connection, null, initialize: action == "connect");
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

        public void Dispose()
        {
            _server.Dispose();
            foreach (var id in Connections.Keys.ToList()) Drop(id);
        }
    }
}
