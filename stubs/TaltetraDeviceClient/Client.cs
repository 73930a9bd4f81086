// Stands in for the client side of the maker's cloud device SDK (Taltetra.Device.Client), which cannot be had.
// The device talks to the device service stand-in over HTTP(S) on this machine (stubs/ConnectionService):
//   GET  {DeviceEventServiceUrl}api/devices/{deviceId}/events          messages queued for the device (JSON array)
//   POST {DeviceServiceUrl}api/devices/{deviceId}/legacy/responses     {correlationId, replyUrl, response}
//   POST {DeviceServiceUrl}api/devices/{deviceId}/legacy/events        a server event (gzip when compressed)
// every request carrying "Authorization: Bearer <connection token>" and "X-Organisation-Id".
// Messages: {"type":"legacyRequest","transactionId":..,"request":{..}}, {"type":"permissionsState","state":{..}},
// {"type":"permissionsMapping","mapping":{..}}.
using System;
using System.IO;
using System.IO.Compression;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using LanguageExt;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Logging.Abstractions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Taltetra.Api.Device.Models;

namespace Taltetra.Device.Client
{
    public interface IDeviceIdentity
    {
        string DeviceId { get; }
        string OrganisationId { get; }
    }

    public interface IConnectionTokenStore
    {
        Task<string> Token();
    }

    public interface IDeviceApiLocations
    {
        string DeviceServiceUrl { get; }
        string DeviceEventServiceUrl { get; }
    }

    public interface IDeviceApiLocationsFactory
    {
        Task<Option<IDeviceApiLocations>> GetApiLocations(IDeviceIdentity identity);
    }

    public interface ILegacyDeviceApiClient
    {
        Task<bool> SendRequestResponse(IDeviceIdentity identity, string correlationId, LegacyResponseModel response);
        Task<bool> SendServerEvent(byte[] serverEvent, bool compress);
    }

    public class LegacyServerRequestEventArgs : EventArgs
    {
        public string TransactionId { get; set; }
        public JObject Request { get; set; }
    }

    public interface ILegacyRequestClient
    {
        event EventHandler<LegacyServerRequestEventArgs> LegacyServerRequest;
    }

    public interface ITaltetraClient
    {
        Task UsingLegacyClient(Func<ILegacyDeviceApiClient, Task> action);
        Task Stop();
    }

    internal interface IReceiveDeviceMessages
    {
        void Receive(JObject message);
    }

    internal class DeviceIdentity : IDeviceIdentity
    {
        public string DeviceId { get; set; }
        public string OrganisationId { get; set; }
    }

    /// <summary>What ConfigureTaltetraClient registers.</summary>
    internal class TaltetraClientOptions
    {
        public string DeviceId;
        public string OrganisationId;
        public string EnrollmentUrl;
        public IConnectionTokenStore TokenStore;
    }

    /// <summary>Without an override, both device services answer at the enrolment address.</summary>
    internal class EnrollmentApiLocationsFactory : IDeviceApiLocationsFactory, IDeviceApiLocations
    {
        public EnrollmentApiLocationsFactory(TaltetraClientOptions options) => DeviceServiceUrl = DeviceEventServiceUrl = options.EnrollmentUrl;
        public string DeviceServiceUrl { get; }
        public string DeviceEventServiceUrl { get; }
        public Task<Option<IDeviceApiLocations>> GetApiLocations(IDeviceIdentity identity) =>
            Task.FromResult(string.IsNullOrEmpty(DeviceServiceUrl) ? Option<IDeviceApiLocations>.None : Option<IDeviceApiLocations>.Some(this));
    }

    internal class TaltetraClient : ITaltetraClient, ILegacyDeviceApiClient, ILegacyRequestClient
    {
        private readonly IDeviceIdentity _identity;
        private readonly IDeviceApiLocations _locations;
        private readonly IConnectionTokenStore _tokenStore;
        private readonly IReceiveDeviceMessages[] _receivers;
        private readonly ILogger _logger;
        private readonly HttpClient _http = new HttpClient();
        private readonly CancellationTokenSource _stop = new CancellationTokenSource();
        private Task _polling = Task.CompletedTask;

        public TaltetraClient(IDeviceIdentity identity, IDeviceApiLocations locations, IConnectionTokenStore tokenStore,
            IReceiveDeviceMessages[] receivers, ILogger logger)
        {
            _identity = identity;
            _locations = locations;
            _tokenStore = tokenStore;
            _receivers = receivers;
            _logger = logger ?? NullLogger.Instance;
        }

        public event EventHandler<LegacyServerRequestEventArgs> LegacyServerRequest;

        public void StartPolling() => _polling = Task.Run(Poll);

        private async Task Poll()
        {
            while (!_stop.IsCancellationRequested)
            {
                try
                {
                    using (var response = await Send(HttpMethod.Get, _locations.DeviceEventServiceUrl, "events", null))
                    {
                        if (response.IsSuccessStatusCode)
                            foreach (JObject message in JArray.Parse(await response.Content.ReadAsStringAsync()))
                                Dispatch(message);
                    }
                }
                catch (Exception e) when (!_stop.IsCancellationRequested)
                {
                    _logger.LogWarning($"Polling device events failed: {e.Message}");
                }
                catch (OperationCanceledException) { }
                try { await Task.Delay(100, _stop.Token); } catch (TaskCanceledException) { }
            }
        }

        private void Dispatch(JObject message)
        {
            if ((string)message["type"] == "legacyRequest")
                LegacyServerRequest?.Invoke(this, new LegacyServerRequestEventArgs
                {
                    TransactionId = (string)message["transactionId"],
                    Request = (JObject)message["request"]
                });
            else
                foreach (var receiver in _receivers)
                    receiver.Receive(message);
        }

        private async Task<HttpResponseMessage> Send(HttpMethod method, string baseUrl, string path, HttpContent content)
        {
            var url = new Uri(new Uri(baseUrl), $"api/devices/{Uri.EscapeDataString(_identity.DeviceId)}/{path}");
            var request = new HttpRequestMessage(method, url) { Content = content };
            request.Headers.TryAddWithoutValidation("Authorization", "Bearer " + await _tokenStore.Token());
            request.Headers.TryAddWithoutValidation("X-Organisation-Id", _identity.OrganisationId ?? "");
            return await _http.SendAsync(request, _stop.Token);
        }

        public async Task<bool> SendRequestResponse(IDeviceIdentity identity, string correlationId, LegacyResponseModel response)
        {
            var body = new JObject { ["correlationId"] = correlationId, ["replyUrl"] = response.ReplyUrl, ["response"] = response.Response };
            using (var answer = await Send(HttpMethod.Post, _locations.DeviceServiceUrl, "legacy/responses",
                       new StringContent(body.ToString(Formatting.None), Encoding.UTF8, "application/json")))
                return answer.IsSuccessStatusCode;
        }

        public async Task<bool> SendServerEvent(byte[] serverEvent, bool compress)
        {
            var bytes = serverEvent;
            if (compress)
                using (var compressed = new MemoryStream())
                {
                    using (var zip = new GZipStream(compressed, CompressionMode.Compress))
                        zip.Write(serverEvent, 0, serverEvent.Length);
                    bytes = compressed.ToArray();
                }
            var content = new ByteArrayContent(bytes);
            content.Headers.ContentType = new System.Net.Http.Headers.MediaTypeHeaderValue("application/json");
            if (compress)
                content.Headers.ContentEncoding.Add("gzip");
            using (var answer = await Send(HttpMethod.Post, _locations.DeviceServiceUrl, "legacy/events", content))
                return answer.IsSuccessStatusCode;
        }

        public Task UsingLegacyClient(Func<ILegacyDeviceApiClient, Task> action) => action(this);

        public async Task Stop()
        {
            _stop.Cancel();
            await _polling;
            _http.Dispose();
        }
    }
}
