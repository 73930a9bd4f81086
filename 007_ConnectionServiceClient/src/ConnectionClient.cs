/*
 * Runs a SignalR client connection to the connection service and pushes server events over it. The
 * constructors validate the configuration and fall through to the last one. Connect builds the hub
 * connection with the licence key, version and token header, binds the request routes to a
 * "ConnectionHub" proxy and starts it. State-change and Closed events update Status, which the
 * watchdog polls. A Closed event marks the client RequiresRestart rather than reconnecting it
 * here. SendEvent chooses the chunked compressed path or the plain JSON path per call from the
 * licence delegate. Dispose stops the connection once, and afterwards Connect and SendEvent do
 * nothing.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Net.WebSockets;
using System.Reflection;
using log4net;
using Microsoft.AspNet.SignalR.Client;
using Newtonsoft.Json;

namespace ConnectionServiceClient {
    
    /// <summary>
    /// WaitFor is virtual, so a subclass can replace the real Task.Delay wait.
    /// </summary>
    public class ConnectionDelay
    {
        public virtual async Task WaitFor(TimeSpan delay)
        {
            await Task.Delay(delay);
        }
    }

    public class ConnectionClient : ICloudConnector, IEventChannel, IDisposable
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod()?.DeclaringType);

        private readonly Func<string> _getConnectionToken;
        private readonly IServerEventMessageBuilder _serverEventMessageBuilder;
        private readonly Func<bool> _isCloudSeriesLicensed;
        private readonly IHubConnectionFactory _connectionFactory;
        private readonly Configuration _configuration;
        private readonly RequestBindings _requestBindings;
        private readonly ConnectionDelay _delay;

        private IHubConnectionWrapper _connection;
        private IHubProxyWrapper _hubProxy;

        /// <summary>
        /// Set once by Dispose under _disposingLock and never cleared, so a disposed client cannot
        /// be reconnected.
        /// </summary>
        private bool _disposing;

        /// <summary>
        /// The shorter constructors only supply default collaborators: a real HubConnectionFactory
        /// and ConnectionDelay.
        /// </summary>
        public ConnectionClient(
            Configuration configuration, 
            RequestBindings requestBindings, 
            Func<string> getConnectionToken,
            IServerEventMessageBuilder serverEventMessageBuilder,
            Func<bool> isCloudSeriesLicensed
        ) : this(
            configuration, 
            requestBindings,
            new HubConnectionFactory(), 
            new ConnectionDelay(), 
            getConnectionToken, 
            serverEventMessageBuilder, 
            isCloudSeriesLicensed)
        {
        }

        public ConnectionClient(
  	        Configuration configuration,
            RequestBindings requestBindings,
            Func<string> getConnectionToken,
            IHubConnectionFactory connectionFactory,
            IServerEventMessageBuilder serverEventMessageBuilder,
            Func<bool> isCloudSeriesLicensed
        ) : this(
            configuration, 
            requestBindings,
            connectionFactory,
            new ConnectionDelay(), 
            getConnectionToken, 
            serverEventMessageBuilder,
            isCloudSeriesLicensed)
        {
        }

        /// <summary>
        /// Serializes SendEvent, Connect and Dispose, so no send or connect begins after disposal
        /// has started.
        /// </summary>
        private object _disposingLock = new object();

        public ConnectionClient(
  	        Configuration configuration,
            RequestBindings requestBindings,
            IHubConnectionFactory connectionFactory,
            ConnectionDelay delay,
            Func<string> getConnectionToken,
            IServerEventMessageBuilder serverEventMessageBuilder,
            Func<bool> isCloudSeriesLicensed)
        {
            // All three values must be non-empty. Each one is used when the connection URL, query
            // string and heartbeat are built.
            if (string.IsNullOrEmpty(configuration.ServiceUrl))
                throw new ArgumentException("No ServiceUrl configured", nameof(configuration));
            if (string.IsNullOrEmpty(configuration.LicenseKey))
                throw new ArgumentException("No LicenseKey configured", nameof(configuration));
            if (string.IsNullOrEmpty(configuration.Version))
                throw new ArgumentException("No Version configured", nameof(configuration));

            // The prefix test is case-sensitive, so a URL beginning "HTTPS:" is rejected too.
            if (!configuration.ServiceUrl.StartsWith("https:"))
            {
                Log.ErrorFormat("Only 'https' supported for connection service urls.\nChange ServiceUrl configuration to use 'https'");
                throw new ArgumentException("Only 'https' ServiceUrl supported", nameof(configuration));
            }
            _connectionFactory = connectionFactory;
            _configuration = configuration;
            _requestBindings = requestBindings;
            _delay = delay;
            _getConnectionToken = getConnectionToken;
            _serverEventMessageBuilder = serverEventMessageBuilder;
            _isCloudSeriesLicensed = isCloudSeriesLicensed;
            Log.InfoFormat("Build: No. of bindings: {0}", _requestBindings.Count);
            // Calls the licence delegate once at construction just for this log line. The send
            // path calls it again on every SendEvent.
            Log.InfoFormat("Client will send : {0}", IsCloudSeriesLicensed ? "compressed" : "uncompressed");

            ReconnectionDelay = TimeSpan.FromSeconds(30);
            Status = new ConnectionStatus(StatusCode.NotStarted, StatusMessages.NotStarted);
        }

        /// <summary>
        /// A null delegate counts as not licensed, which selects the plain JSON send path.
        /// </summary>
        private bool IsCloudSeriesLicensed => _isCloudSeriesLicensed?.Invoke() == true;

        public TimeSpan ReconnectionDelay { get; }

        /// <summary>
        /// True only while a connection object exists and the last state change reported Connected.
        /// </summary>
        public bool IsConnected => _connection != null && Status.StatusCode == StatusCode.Connected;

        public ConnectionStatus Status { get; private set; }

        public IEventChannel EventChannel => this;
        /// <summary>
        /// Nothing in the body is awaited, so the method runs synchronously inside the lock, and
        /// any exception from building or sending is logged instead of thrown.
        /// </summary>
        public async Task SendEvent(ServerEvent serverEvent)
        {
            lock (_disposingLock)
            {
                if (_disposing)
                    return;

                try
                {
                    
                if(IsCloudSeriesLicensed)
                {
                    SendEventWithHeader(serverEvent);
                    return;
                }
                    SendEventWithoutHeader(serverEvent);

                }
                catch (Exception e)
                {
                    Log.Error("SendEvent: ", e);
                }

            }
        }

        /// <summary>
        /// Sends the whole event as one JSON string through the hub's "ServerEvent" method. Nothing
        /// is sent if the proxy is not yet created.
        /// </summary>
        private void SendEventWithoutHeader(ServerEvent serverEvent)
        {
            var messageData = JsonConvert.SerializeObject(serverEvent, Formatting.None);
            
            // SignalR  messageData can't be > 32K
            if (messageData.Length > 32000)
            {
                Log.Warn($"SendEventWithoutHeader: Serialized message too large. Will not send. FilterId:{serverEvent.FilterId}, Data Len.: {messageData.Length} (chars)");
                return;
            }
            Log.Info($"SendEventWithoutHeader FilterId:{serverEvent.FilterId}, Data Len.: {messageData.Length} (chars)");
            _hubProxy?.Invoke("ServerEvent", messageData);
        }

        /// <summary>
        /// The builder splits the event into chunks, and each chunk goes through its own
        /// "ServerEventWithHeader" call, in the order Chunks yields them.
        /// </summary>
        private void SendEventWithHeader(ServerEvent serverEvent)
        {
            var message = _serverEventMessageBuilder.Build(serverEvent);
            
            foreach (var chunk in message.Chunks)
                _hubProxy?.Invoke("ServerEventWithHeader", chunk);

            Log.Info($"SendEventWithHeader FilterId:{serverEvent.FilterId}, MessageId: {message.Id}, Data Len.: {message.Length} (bytes), Chunks: {message.Chunks.Count()}");
        }

        /// <summary>
        /// The setup runs under the lock, but StartConnection is awaited after it, because C# does
        /// not allow await inside a lock block.
        /// </summary>
        public async void Connect()
        {
            lock (_disposingLock)
            {
                if (_disposing)
                    return;

                Log.InfoFormat("Connect to: msm-connection-service");
                if (string.IsNullOrEmpty(_configuration.ServiceUrl))
                    return;

                // A second Connect while a connection object exists does nothing, so only one hub
                // connection is built per client.
                if (_connection != null)
                    return;

                BuildConnection();
                WireUpHubProxy();
            }

            await StartConnection();
        }

        private void BuildConnection()
        {
            var serviceUrl = ReadConnectionServiceUrl();
            // Example: LicenseKey "K1" and Version "3.2" give "licensekey=K1&version=3.2". The
            // values are concatenated without URL encoding, and the log line masks the key.
            var queryString =
                "licensekey=" + _configuration.LicenseKey +
                "&version=" + _configuration.Version;

            Log.InfoFormat("Connect to: {0}?licensekey=***&version={1}", serviceUrl, _configuration.Version);

            _connection = _connectionFactory.Build(serviceUrl, queryString);

            // The token is fetched once, when the connection is built. Later token changes take
            // effect only on a new connection.
            _connection.Headers.Add("token", _getConnectionToken());
            _connection.Error += ConnectionError;
            _connection.Closed += Reconnect;
            _connection.StateChanged += OnStateChange;
        }

        /// <summary>
        /// Does not reconnect. It only marks the status RequiresRestart, which the watchdog detects
        /// and answers by disposing and rebuilding the client.
        /// </summary>
        private void Reconnect()
        {
            Status = new ConnectionStatus(StatusCode.RequiresRestart, StatusMessages.RequiresRestart);
        }

        private void Disconnect()
        {
            Log.InfoFormat("Disconnect from: msm-connection-service");
            Log.InfoFormat("Disconnect: {0}", _connection?.ConnectionId);

            StopConnection();
        }

        private object stopLockObj = new object();

        private void StopConnection()
        {
            // Handlers are detached before Stop, so the Closed event raised by stopping does not
            // mark the client RequiresRestart. If Stop or Dispose throws, _connection is kept and
            // Status is not set to NotRunning.
            lock(stopLockObj) 
            {
                try
                {
                    if (_connection != null)
                    {
                        Log.InfoFormat("Stop connection: {0}", _connection.ConnectionId);
                        _connection.Error -= ConnectionError;
                        _connection.Closed -= Reconnect;
                        _connection.StateChanged -= OnStateChange;
                        _connection.Stop();
                        _connection.Dispose();
                        _connection = null;
                    }

                    Status = new ConnectionStatus(StatusCode.NotRunning, StatusMessages.NotRunning);
                }
                catch (Exception e)
                {
                    Log.WarnFormat("Exception thrown while stopping connection: {0}", e);
                }
            }
        }

        private void WireUpHubProxy()
        {
            Log.InfoFormat("WireUpHubProxy: No. of bindings: {0}", _requestBindings.Count);
            // The proxy must be created before Start, so the bindings are wired to the hub before
            // the connection opens.
            _hubProxy = _connection.CreateHubProxy("ConnectionHub");
            _requestBindings.Bind(_hubProxy, _connection);
        }

        private async Task StartConnection()
        {
            try
            {
                Log.Info("StartConnection: Attempting to connect to connection service...");

                // Start failures are only logged. Status changes come only from OnStateChange, so
                // a failed start leaves whatever status was last set.
                await _connection.Start();

                Log.InfoFormat("StartConnection: Connected: ConnectionId: {0}", _connection.ConnectionId);
            }
            catch (Exception e)
            {
                Log.Error("StartConnection: ", e);
            }
        }

        private void ConnectionError(Exception exception)
        {
            // WebSocketException is logged as a warning with details at debug level. Every other
            // error is logged at error level.
            if (exception is WebSocketException)
            {
                Log.WarnFormat("SignalR: WebSocketException: {0}. {1}. (SignalR will usually fix itself. For more detail use debug logging)", exception.Message, exception.InnerException?.Message);
                Log.Debug("SignalR: WebSocketException: ", exception);
                return;
            }
            Log.Error("SignalR: ConnectionError:", exception);
        }

        

        private void OnStateChange(StateChange stateChange)
        {
            Log.InfoFormat("CloudConnector Connection Client State change: {0}", stateChange.NewState);
            // Only Connected and Disconnected states change Status. Other states, such as
            // Connecting or Reconnecting, leave the previous status in place.
            switch (stateChange.NewState)
            {
                case ConnectionState.Connected:
                    Status = new ConnectionStatus(StatusCode.Connected, StatusMessages.Connected);
                    break;
                case ConnectionState.Disconnected:
                    Status = new ConnectionStatus(StatusCode.NotConnected, StatusMessages.NotConnected);
                    break;
            }
        }

        private string ReadConnectionServiceUrl() => _configuration.ServiceUrl
            + (_configuration.ServiceUrl.EndsWith("/") ? "" : "/")
            + "signalr/hubs";

        public void Dispose()
        {
            lock (_disposingLock)
            {
                // Repeated Dispose calls are no-ops after the first.
                if (_disposing)
                    return;

                _disposing = true;

                Disconnect();

                Log.InfoFormat("Connection disposed");
            }
        }

        public void SendHeartbeat()
        {
            // The licence key is the heartbeat payload. Before Connect has created a proxy this
            // does nothing.
            _hubProxy?.Invoke("Heartbeat", _configuration.LicenseKey);
        }
    }
}
