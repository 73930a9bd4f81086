/*
 * Adapts a SignalR HubConnection to IHubConnectionWrapper, passing through start and stop, the
 * connection ID, state, tracing, client certificates and events, and wrapping hub proxies in
 * HubProxyWrapper. The constructor attaches logging handlers for slow connection, reconnecting,
 * reconnected, state changes and received messages. Each handler reads the connection ID when its
 * event fires, not when the handler is attached. Handlers added through Error, Closed and
 * StateChange go straight onto the inner connection, so removing one needs the same delegate
 * instance that was added.
 */
using System;
using System.IO;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using log4net;
using Microsoft.AspNet.SignalR.Client;

namespace DataBrokerClient.Client
{
    internal class HubConnectionWrapper : IHubConnectionWrapper
    {
        private readonly HubConnection _hubConnection;
        /// <summary>
        /// The logger is named after the declaring type, which is found by reflection when the type
        /// is initialized.
        /// </summary>
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public HubConnectionWrapper(string url, string queryString)
        {
            _hubConnection = new HubConnection(url, queryString);
            _hubConnection.ConnectionSlow += () => Log.InfoFormat("SignalR Connection is slowed (ID: {0})", _hubConnection.ConnectionId);
            _hubConnection.Reconnecting += () => Log.DebugFormat("SignalR Connection is reconnecting (ID: {0})", _hubConnection.ConnectionId);
            _hubConnection.Reconnected += () => Log.DebugFormat("SignalR Connection is reconnected (ID: {0})", _hubConnection.ConnectionId);
            // The StateChange event below subscribes to this same StateChanged event, so its
            // subscribers run alongside this log entry.
            _hubConnection.StateChanged += state => Log.DebugFormat("SignalR Connection state changed from '{0}' to '{1}' (ID: {2})", state.OldState, state.NewState, _hubConnection.ConnectionId);
            // Every raw received message is logged in full at debug level, so debug logging
            // records all message contents.
            _hubConnection.Received += received => Log.DebugFormat("SignalR Connection received: '{0}' (ID: {1})", received, _hubConnection.ConnectionId);
        }

        public void AddClientCertificate(X509Certificate2 clientCertificate)
        {
            _hubConnection.AddClientCertificate(clientCertificate);
        }

        public event Action<Exception> Error
        {
            add { _hubConnection.Error += value; }
            remove { _hubConnection.Error -= value; }
        }

        public event Action Closed
        {
            add { _hubConnection.Closed += value; }
            remove { _hubConnection.Closed -= value; }
        }

        public string ConnectionId
        {
            get
            {
                return _hubConnection.ConnectionId;
            }
            set
            {
                _hubConnection.ConnectionId = value;
            }
        }

        public ConnectionState State
        {
            get { return _hubConnection.State; }
        }

        public TraceLevels TraceLevel
        {
            get
            {
                return _hubConnection.TraceLevel;
            }
            set
            {
                _hubConnection.TraceLevel = value;
            }
        }

        public TextWriter TraceWriter
        {
            get
            {
                return _hubConnection.TraceWriter;
            }
            set
            {
                _hubConnection.TraceWriter = value;
            }
        }

        public IHubProxyWrapper CreateHubProxy(string hubName)
        {
            // Each call creates a new proxy wrapper. The SignalR client requires proxies to be
            // created before Start.
            return new HubProxyWrapper(_hubConnection.CreateHubProxy(hubName));
        }

        public void Stop()
        {
            _hubConnection.Stop();
        }

        /// <summary>
        /// The connection task is returned without being awaited, so the connection is usable only
        /// after that task completes.
        /// </summary>
        public System.Threading.Tasks.Task Start()
        {
            return _hubConnection.Start();
        }

        public event Action<StateChange> StateChange
        {
            add { _hubConnection.StateChanged += value; }
            remove { _hubConnection.StateChanged -= value; }
        }
    }
}
