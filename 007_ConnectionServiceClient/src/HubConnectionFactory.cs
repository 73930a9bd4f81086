/*
 * Builds SignalR hub connections and wraps them so callers reach the connection only through
 * IHubConnectionWrapper. Each factory creates a HubConnection from the URL and query string and
 * differs only in the transport it hands the wrapper. The plain factory leaves the wrapper's
 * automatic choice, and the others fix WebSockets, server-sent events or long polling. The wrapper
 * passes state, headers, proxies and events straight through to the connection. On Start it hooks
 * a received-message counter, turns on full SignalR tracing to a log4net logger and starts with a
 * newly created transport.
 */
using System.Collections.Generic;
using Microsoft.AspNet.SignalR.Client;
using Microsoft.AspNet.SignalR.Client.Http;
using Microsoft.AspNet.SignalR.Client.Transports;

namespace ConnectionServiceClient
{
    public class HubConnectionFactory : IHubConnectionFactory
    {
        public IHubConnectionWrapper Build(string url, string queryString)
        {
            return new HubConnectionWrapper(new HubConnection(url, queryString));
        }
    }

    public class WebSocketConnectionFactory : IHubConnectionFactory
    {
        public IHubConnectionWrapper Build(string url, string queryString)
        {
            return new HubConnectionWrapper(new HubConnection(url, queryString), () => new WebSocketTransport());
        }
    }

    public class ServerSentEventsConnectionFactory : IHubConnectionFactory
    {
        public IHubConnectionWrapper Build(string url, string queryString)
        {
            return new HubConnectionWrapper(new HubConnection(url, queryString), () => new ServerSentEventsTransport());
        }
    }

    public class LongPollingConnectionFactory : IHubConnectionFactory
    {
        public IHubConnectionWrapper Build(string url, string queryString)
        {
            return new HubConnectionWrapper(new HubConnection(url, queryString), () => new LongPollingTransport());
        }
    }

    public class HubConnectionWrapper : IHubConnectionWrapper
    {
        /// <summary>
        /// Static, like the counter below, so it is shared by every wrapper instance and counts
        /// cover all connections in the process.
        /// </summary>
        private static readonly log4net.ILog ConnectionServiceLog = log4net.LogManager.GetLogger("ConnectionServiceLogger");

        private static long _messageCount;

        private readonly HubConnection _connection;
        /// <summary>
        /// Held as a factory so each Start call creates a fresh transport instance rather than
        /// reusing one.
        /// </summary>
        private readonly System.Func<IClientTransport> _connectionTransport;

        public HubConnectionWrapper(HubConnection connection)
        {
            _connection = connection;
            
            // Without an explicit transport, AutoTransport picks one at start-up using its own
            // HTTP client.
            _connectionTransport = () => new AutoTransport(new DefaultHttpClient());
        }

        public HubConnectionWrapper(HubConnection connection, System.Func<IClientTransport> connectionTransport)
        {
            _connection = connection;
            _connectionTransport = connectionTransport;
        }

        public void Dispose()
        {
            _connection.Dispose();
        }

        public ConnectionState State => _connection.State;

        public string ConnectionId => _connection.ConnectionId;
        
        public IHubProxyWrapper CreateHubProxy(string hubName)
        {
            return new HubProxyWrapper(_connection.CreateHubProxy(hubName));
        }

        public System.Threading.Tasks.Task Start()
        {
            // Subscribes before starting so messages arriving right after the connection opens are
            // counted.
            _connection.Received += AfterReceivedDataHasBeenProcessed;

            _connection.TraceLevel = TraceLevels.All;
            _connection.TraceWriter = new GarneRo.Core.Log4NetTraceWriter(log4net.LogManager.GetLogger("SignalRLogger"));

            // Returns the start task without awaiting it; callers await it to know when the
            // connection is up.
            return _connection.Start(_connectionTransport());
        }

        private static void AfterReceivedDataHasBeenProcessed(string obj)
        {
            System.Threading.Interlocked.Increment(ref _messageCount);

            ConnectionServiceLog.Debug($"Total messages processed (reported on every message): {_messageCount}");

            // Log in multiples of 10
            var countLogFrequency = 10;
            // Logs at Info only when the total reaches a multiple of ten, e.g. the 10th, 20th and
            // 30th message, while every message is logged at Debug above.
            if (_messageCount % countLogFrequency == 0)
                ConnectionServiceLog.Info($"Total messages processed (reported in multiples of {countLogFrequency}): {_messageCount}");
        }

        public void Stop()
        {
            _connection.Stop();
        }

        public IDictionary<string, string> Headers => _connection.Headers;

        /// <summary>
        /// These accessors forward subscriptions to the underlying connection, so handlers attach
        /// directly to it rather than to this wrapper.
        /// </summary>
        public event System.Action<System.Exception> Error
        {
            add { _connection.Error += value; }
            remove { _connection.Error -= value; }
        }

        public event System.Action Closed
        {
            add { _connection.Closed += value; }
            remove { _connection.Closed -= value; }
        }

        public event System.Action<StateChange> StateChanged
        {
            add { _connection.StateChanged += value; }
            remove { _connection.StateChanged -= value; }
        }

        
    }
}
