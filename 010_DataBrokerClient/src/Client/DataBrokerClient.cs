using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using System.Threading.Tasks;
using DataBrokerClient.DataProvider;
using log4net;
using Microsoft.AspNet.SignalR.Client;
using Newtonsoft.Json.Linq;
using Constants = DataBrokerClient.Client.Constants;

namespace DataBrokerClient.Client
{
    public class DataBrokerClient : IDataBrokerClient
    {
        private static readonly ILog Log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

        private static readonly Dictionary<string, object> CompletedAttributes = new Dictionary<string, object>{{"finished", "true"}};
        private static readonly Dictionary<string, object> IncompletedAttributes = new Dictionary<string, object>{{"finished", "false"}};

        private const int DefaultMaxBytesToStream = 450000000; //Around 0.4GB
        private readonly IDataProvider _dataProvider;
        private readonly IHubConnectionFactory _hubFactory;
        private readonly IHttpClientFactory _httpClientFactory;
        private readonly IRequestBuilder _requestBuilder;
        private readonly ICancellationStore _cancellationStore;
        private readonly IStreamableDataProviderFactory _streamableDataProviderFactory;
        private readonly IHeartRateMonitor _heartRateMonitor;

        private string _serverIP;
        private string _hubPort;
        private string _apiPort;
        private string _schoolID;
        private string _organizationID;
        private string _serverID;
        private IHubConnectionWrapper _connection;
        private IHubProxyWrapper _myHub;
        private X509Certificate2 _clientCertificate;
        private readonly ITimeCheckerFactory _timeCheckerFactory;
        private readonly ITaskRunner _taskRunner;

        public DataBrokerClient(IDataProvider dataProvider) :this(dataProvider, new HubConnectionFactory(), new HttpClientFactory(), new RequestBuilder(), new CancellationStore(), new StreamableDataProviderFactory(), new HeartRateMonitor(new TimerWrapper(TimeSpan.FromMinutes(1))), new TimeCheckerFactory(), new TaskRunner())
        {
        }

        public TimeSpan ReconnectionDelay { get; set; } = TimeSpan.FromSeconds(30);

        public DataBrokerClient(IDataProvider dataProvider, IHubConnectionFactory hubFactory,
            IHttpClientFactory httpClientFactory, IRequestBuilder requestBuilder, ICancellationStore cancellationStore, IStreamableDataProviderFactory streamableDataProviderFactory, IHeartRateMonitor heartRateMonitor, ITimeCheckerFactory timeCheckerFactory, ITaskRunner taskRunner)
        {
            _dataProvider = dataProvider;
            _hubFactory = hubFactory;
            _httpClientFactory = httpClientFactory;
            _requestBuilder = requestBuilder;
            _cancellationStore = cancellationStore;
            _streamableDataProviderFactory = streamableDataProviderFactory;
            _heartRateMonitor = heartRateMonitor;
            _timeCheckerFactory = timeCheckerFactory;
            _taskRunner = taskRunner;
            _heartRateMonitor.HeartbeatFailed += RestartSignalRConnection;
            Status = new ConnectionStatus(StatusCode.NotStarted, StatusMessages.NotStarted);
        }

        private bool IsSecure => _clientCertificate != null;

        private string SendDataUrl => BaseUrl + "sources/SourceData";

        private string BaseUrl
        {
            get
            {
                return IsSecure ? $"https://{_serverIP}:{_hubPort}/" : $"http://{_serverIP}:{_apiPort}/";
            }
        }

        private string DataBrokerVersionUrl => BaseUrl + "api/version";

        private string BlobUrl => BaseUrl + "sources/PostBlob/";

        public ConnectionStatus Status { get; private set; }

        public async void GetDataBrokerVersion()
        {
            try
            {
                var client = _httpClientFactory.GetHttpClient();
                client.Timeout = TimeSpan.FromSeconds(10);
                var version = await client.GetStringAsync(DataBrokerVersionUrl);
                Log.InfoFormat("Broker version: {0}", version);
            }
            catch (Exception e)
            {
                Log.Error("GetDataBrokerVersion:\n", e);
            }
        }

        public Task Start(X509Certificate2 clientCertificate)
        {
            _clientCertificate = clientCertificate;
            return Start();
        }

        public Task Start()
        {
            if (_clientCertificate == null)
            {
                Log.WarnFormat("No client certificate available. DataBrokerClient does not support insecure broker comms. Will not start.");
                return Task.FromResult(false);
            }

            try
            {
                ReadConfiguration();
                GetDataBrokerVersion();
                Log.InfoFormat("Data broker client (ServerID: {0}) will connect to the server", _serverID);
                return StartSignalRConnection();
            }
            catch (Exception e)
            {
                Log.Error("Start:\n", e);
                return Task.FromResult(false);
            }
        }

        private Task StartSignalRConnection()
        {
            BuildConnection();
            WireUpHubConnection();
            return StartConnection();
        }

        private void RestartSignalRConnection()
        {
            StopConnection();
            StartSignalRConnection().Wait();
        }

        private void BuildConnection()
        {
            string scheme = IsSecure ? "https" : "http";
            string port = IsSecure ? _hubPort : _apiPort;
            string url = $"{scheme}://{_serverIP}:{port}/signalr/hubs";
            string queryString = $"serverid={_serverID}";
            Log.InfoFormat("Use broker url: {0}, Query: {1}", url, queryString);
            _connection = _hubFactory.GetConnection(url, queryString);

            if (IsSecure)
            {
                _connection.AddClientCertificate(_clientCertificate);
            }
        }

        private void WireUpHubConnection()
        {
            _myHub = _connection.CreateHubProxy("InsightHub");
            _myHub.Register<string, string>("SendBlob", SendBlobHandler);
            _myHub.Register<string, string>("SendResizedBlob", SendResizedBlobHandler);
            _myHub.Register<string, Dictionary<string, string>>("PostData", PostDataAsync);
            _myHub.Register<Dictionary<string, string>>("StopRightNow", StopRightNow);
            _myHub.Register("QueryVersion", QueryVersion);
            _myHub.Register("RejoinGroup", JoinGroup);
            _myHub.Register<TimeSpan>("ConfigureHeartRate", ConfigureHeartRate);
            _myHub.Register<string>("HeartbeatResponse", id => { _heartRateMonitor.HeartbeatReceived(id); });
            _connection.Error += ClientConnectionError;
            _connection.Closed += ReconnectServer;
            _connection.StateChange += ConnectionOnStateChange;
        }

        private void ConnectionOnStateChange(StateChange stateChange)
        {
            if (stateChange.NewState == ConnectionState.Connected)
            {
                Status = new ConnectionStatus(StatusCode.Connected, StatusMessages.Connected);
            }

            if (stateChange.NewState == ConnectionState.Disconnected)
            {
                Status = new ConnectionStatus(StatusCode.NotConnected, StatusMessages.NotConnected);
            }
        }

        private void ConfigureHeartRate(TimeSpan period)
        {
            _heartRateMonitor.ChangePeriodTo(period);
        }

        private void QueryVersion()
        {
            _myHub.Invoke("Version",
                new Dictionary<string, string>()
                {
                    {"ServerID", _serverID},
                    {"ClientVersion", Assembly.GetExecutingAssembly().GetName().Version.ToString()},
                    {"SchoolID", _schoolID},
                    {"OrgID", _organizationID}
                });
        }

        private void StopRightNow(Dictionary<string, string> options)
        {
            var requestId = options.GetStringOption("requestid", "");
            Log.InfoFormat("Cancelling request for request: {0}", requestId);
            _cancellationStore.Cancel(requestId);
        }

        private void PostDataAsync(string source, Dictionary<string, string> options)
        {
            _taskRunner.RunTask(() => { PostData(source, options); });
        }

        private async void PostData(string source, Dictionary<string, string> options)
        {
            var maxDataSize = options.GetIntOption("data_limit", DefaultMaxBytesToStream);
            string requestId = options.GetStringOption("requestid", "");
            const int defaultChunkSize = 64000;
            int postPageSize = options.GetIntOption("post_page_size", defaultChunkSize);
            var customTimeout = options.GetTimeSpanInSecsOption("timeout_secs", TimeSpan.MaxValue);
            string dataType = options.GetStringOption("data_type", "json");
            Log.InfoFormat ("Incoming request {0} for source: {1} (Max data bytes: {2}, page size: {3}, with timeout: {4})", requestId, source, maxDataSize, postPageSize, customTimeout);

            try
            {
                var token = _cancellationStore.BuildToken(requestId);

                string cleanSource = source.ToLower();
                if (cleanSource == "client_status")
                {
                    PostClientConnected(string.Format("{0}sources/ClientConnected", BaseUrl), _serverID, source);
                    return;
                }
                SourceData responseData = new SourceData
                {
                    Source = cleanSource,
                    ServerID = _serverID,
                    Data = GetData(cleanSource)
                };
                await PostSourceData(responseData, SendDataUrl, maxDataSize, postPageSize, requestId, customTimeout, token, dataType);
            }
            catch (Exception ex)
            {
                Log.Error("SendDataHandler:\n", ex);
            }
            finally
            {
                _cancellationStore.RemoveRequest(requestId);
            }
        }

        private async void SendBlobHandler(string id, string message)
        {
            Log.Info($"Incoming request's Blob ID : {id}, Message: {message}");
            if (message != "SendDataToInsight")
            {
                return;
            }
            try
            {
                await PostBlob(id);
            }
            catch (Exception ex)
            {
                Log.Error("SendBlobHandler:\n", ex);
            }
        }

        private async void SendResizedBlobHandler(string id, string message)
        {
            Log.Info($"Incoming resized blob request's Blob ID : {id}, Message: {message}");
            if (message != "SendDataToInsight")
            {
                return;
            }
            try
            {
                await PostResizedBlob(id);
            }
            catch (Exception ex)
            {
                Log.Error("SendResizedBlobHandler:\n", ex);
            }
        }

        private Task StartConnection()
        {
            return _connection.Start().ContinueWith(openConnection =>
            {
                if (openConnection.IsFaulted)
                {
                    Log.Error("Failed to open connection:\n", openConnection.Exception?.GetBaseException());
                    Status = new ConnectionStatus(StatusCode.ConnectionFailed, StatusMessages.FailedToOpen);
                    ManuallyFailConnectionIfConnectionAppearsInvalid();
                    return;
                }
                else
                {
                    JoinGroup();
                }
            });
        }

        private void ManuallyFailConnectionIfConnectionAppearsInvalid()
        {
            if (string.IsNullOrEmpty(_connection.ConnectionId))
            {
                _connection.Closed -= ReconnectServer;
                Task.Run(() => { ReconnectServer(); });
            }
        }

        private async void JoinGroup()
        {
            Log.InfoFormat("Connected with broker. Connection ID: {0}", _connection.ConnectionId);
            await _myHub.Invoke<string>("JoinGroup", _serverID).ContinueWith(joinGroup =>
            {
                if (joinGroup.IsFaulted)
                {
                    Log.Error("Failed to join group:\n", joinGroup.Exception?.GetBaseException());
                    ReconnectServer();
                    return;
                }

                _connection.Closed -= ReconnectServer;
                _connection.Closed += ReconnectServer;
                Log.InfoFormat("Joined group as: {0}", _serverID);
                Log.Info("Successfully joined the client group");
                _heartRateMonitor.Start(_myHub, _connection, _serverID);
            });
        }

        private void ClientConnectionError(Exception exception)
        {
            if (!(exception is System.Net.WebSockets.WebSocketException))
            {
                Log.Error("SignalR: ClientConnectionError:", exception);
            }
        }

        private async void ReconnectServer()
        {
            try
            {
                Log.Info("Reconnect to server");
                _heartRateMonitor.Stop();
                await Task.Delay(ReconnectionDelay);
                await StartConnection();
            }
            catch (Exception ex)
            {
                Log.Error("ReconnectServer:\n", ex);
            }
        }

        public void Stop()
        {
            _heartRateMonitor.Stop();
            ReleaseCertificate();
            StopConnection();
        }

        private void ReleaseCertificate()
        {
            _clientCertificate?.Dispose();
            _clientCertificate = null;
        }

        private void StopConnection()
        {
            if (_connection == null)
            {
                return;
            }

            Log.InfoFormat("Stop connection. ID: {0}", _connection.ConnectionId);
            _connection.Error -= ClientConnectionError;
            _connection.Closed -= ReconnectServer;
            _connection.StateChange -= ConnectionOnStateChange;
            _connection.Stop();
            Status = new ConnectionStatus(StatusCode.NotRunning, StatusMessages.NotRunning);
        }

        private DataWithEmptyEntry<JObject> GetData(string source)
        {
            try
            {
                IReportResults currentResults = _dataProvider.GetResults(source);
                if (source != "school")
                {
                    currentResults = currentResults.AddColumn("school_id", _schoolID);
                }
                return new DataWithEmptyEntry<JObject>
                {
                    Data = currentResults.ToJObject(),
                    Empty = new EmptyResults(currentResults).ToJObject().First()
                };
            }
            catch (Exception ex)
            {
                Log.Error("GetData: ", ex);
                return new DataWithEmptyEntry<JObject>();
            }
        }

        private async Task PostSourceData(SourceData data, string uri, int maxDataSize, int postPageSize, string requestId, TimeSpan timeout, CancellationToken token, string dataType)
        {
            try
            {
                Log.InfoFormat("Post data to broker");
                Log.InfoFormat("Posting respone to {0}", uri);
                using IHttpClientWrapper httpClientWrapper = GetHttpClient();
                ITimeChecker checker = _timeCheckerFactory.Build(timeout);
                var writer = _streamableDataProviderFactory.OfType(dataType).Build(data.Data, maxDataSize, postPageSize, checker);
                int page = 0;
                while (!writer.Finished)
                {
                    var postUrl = BuildPostUrl(data, uri, requestId, page, IncompletedAttributes);
                    var response = await PostResponse(token, postUrl, writer, httpClientWrapper);
                    if (!response.IsSuccessStatusCode)
                    {
                        return;
                    }
                    response.Dispose();
                    page++;
                }

                var finalUrl = BuildPostUrl(data, uri, requestId, page, CompletedAttributes);
                var finalResponse = await PostResponse(token, finalUrl, writer, httpClientWrapper);
                if (!finalResponse.IsSuccessStatusCode)
                {
                    return;
                }
                Log.Info("Finished posting final page to broker");
            }
            catch (TaskCanceledException)
            {
                Log.InfoFormat("Task was cancelled for {0}", requestId);
            }
            catch (Exception ex)
            {
                Log.Error("PostSourceData:\n", ex);
            }
        }

        private static string BuildPostUrl(SourceData data, string uri, string requestId, int page, IDictionary<string, object> extraAttributes = null)
        {
            return $"{uri}"
                .AppendAttribute("serverID", data.ServerID)
                .AppendAttribute("source", data.Source)
                .AppendAttribute("page", page.ToString())
                .AppendAttributeIfNotEmpty("requestid", requestId)
                .AppendAttributes(extraAttributes);
        }

        private async Task<HttpResponseMessage> PostResponse(CancellationToken token, string postUrl,
            ISizeLimitedDataWriter writer, IHttpClientWrapper httpClientWrapper)
        {
            HttpRequestMessage request = _requestBuilder.BuildRequest(postUrl, writer);
            HttpResponseMessage response = await httpClientWrapper.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, token);
            if (!response.IsSuccessStatusCode)
            {
                Log.WarnFormat("Data not posted to broker: {0}", response.ReasonPhrase);
            }
            return response;
        }

        private void PostClientConnected(string uri, string serverID, string source)
        {
            Log.InfoFormat("Post data to broker");
            using var httpClientWrapper = GetHttpClient();
            var response =
                httpClientWrapper
                    .PostAsync(string.Format("{0}?serverID={1}&source={2}", uri, serverID, source), "client_connected")
                    .Result;
            if (!response.IsSuccessStatusCode)
            {
                Log.WarnFormat("Data not posted to broker: {0}", response.ReasonPhrase);
            }
            Log.InfoFormat("Finished posting data to broker");
        }

        private IHttpClientWrapper GetHttpClient()
        {
            if (IsSecure)
            {
                return GetSecuredHttpClient();
            }
            return _httpClientFactory.GetHttpClient();
        }

        private IHttpClientWrapper GetSecuredHttpClient()
        {
            var clientHandler = new System.Net.Http.WebRequestHandler {ClientCertificateOptions = System.Net.Http.ClientCertificateOption.Manual};
            clientHandler.ClientCertificates.Add(_clientCertificate);
            return _httpClientFactory.GetHttpClient(clientHandler);
        }

        private async Task PostBlob(string id)
        {
            Blob blobData = _dataProvider.GetBlob("screenshot", id);
            await PostBlobData(new BlobData{ServerID = _serverID, Id = id, Data = blobData.Data, Type = blobData.Type});
        }

        private async Task PostResizedBlob(string id)
        {
            Blob blobData = _dataProvider.GetBlob("screenshot", id);
            var data = ResizeImage(blobData.Data);
            await PostBlobData(new BlobData { ServerID = _serverID, Id = id, Data = data, Type = blobData.Type, IsResized = true });
        }

        private async Task PostBlobData(BlobData blob)
        {
            using var httpClientWrapper = GetHttpClient();
            var response = await httpClientWrapper.PostAsJsonAsync(BlobUrl, blob);
            if (!response.IsSuccessStatusCode)
            {
                Log.WarnFormat("Data not posted to broker: {0}", response.ReasonPhrase);
            }
        }

        private static byte[] ResizeImage(byte[] data)
        {
            using (var source = System.Drawing.Image.FromStream(new MemoryStream(data)))
            using (var img = new System.Drawing.Bitmap(source,
                new System.Drawing.Size(Constants.Width, Constants.Height)))
            {
                var ms = new MemoryStream();
                img.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg);
                return ms.ToArray();
            }
        }

        private Dictionary<string, string> GetConfiguration()
        {
            var config = _dataProvider.GetResults("configuration")
                .Rows.ToDictionary(r => r.Data.ElementAt(0).ToString().Trim(), r => r.Data.ElementAt(1).ToString().Trim());
            Log.Info(
                $"Configuration:\n{string.Join("\n", config.Select(kvp => $"{kvp.Key}:{kvp.Value}"))}");
            return config;
        }

        private void ReadConfiguration()
        {
            var config = GetConfiguration();
            config.TryGetValue("address", out _serverIP);
            config.TryGetValue("hub_port", out _hubPort);
            config.TryGetValue("api_port", out _apiPort);
            config.TryGetValue("school_id", out _schoolID);
            config.TryGetValue("server_id", out _serverID);
            config.TryGetValue("organisation_id", out _organizationID);
            
            if (string.IsNullOrEmpty(_hubPort))
            {
                throw new InvalidConfigurationException(nameof(_hubPort), _hubPort);
            }
            var hubUrl = $"https://{_serverIP}:{_hubPort}";
            if (!Uri.IsWellFormedUriString(hubUrl, UriKind.Absolute))
            {
                throw new InvalidHubUriConfiguration(hubUrl);
            }
            if (string.IsNullOrEmpty(_serverID))
            {
                throw new InvalidConfigurationException(nameof(_serverID), _serverID);
            }
        }
    }
}
