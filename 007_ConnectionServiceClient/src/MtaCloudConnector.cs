/*
 * Connects the application to the cloud device service through a hosted device client and sends
 * server events to it. The constructor only configures the host's services: logging through
 * log4net, the shared objects the request actor needs, the legacy request actor itself, the
 * optional permissions services, and the client's identity and endpoints. Connect starts the host
 * once and keeps the resulting client, which SendEvent and Disconnect then use. Until then the
 * client is empty and both of them only log. Dispose is the same as Disconnect.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Text;
using System.Threading.Tasks;
using ApplicationDataDLL;
using Taltetra.Device.Client;
using Taltetra.Device.Client.Actors;
using Taltetra.Device.Client.Hosting;
using log4net;
using LanguageExt;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;

namespace ConnectionServiceClient
{
    public class MtaCloudConnector : ICloudConnector, IEventChannel, IDisposable
    {
        /// <summary>
        /// Empty until the host has started; set by Start.
        /// </summary>
        private Option<ITaltetraClient> _client;
        private readonly TaltetraHost _host;

        public MtaCloudConnector(Configuration configuration, Services.IUserAccessTokenService userAccessTokenService,
            IConsoleGateKeeper consoleGateKeeper, RequestContextBuilder requestContextBuilder,
            List<object> controllers, List<RouteBinding> routeBindings, Services.IBoundRoutesService boundRoutesService,
            clsApplicationData applicationData, IClsConsoleAccessRights consoleAccessRights,
            Func<string> connectionTokenProvider)
        {
            var organisationId = configuration.OrganisationId;
            var deviceId = configuration.LicenseKey;
            var sharedSecret = configuration.SharedSecret;
            var enrollmentUrl = configuration.EnrollmentUrl;

            _host = new TaltetraHost(services => services
                .AddHttpClient()
                .AddLogging(l =>
                {
                    // Debug output is only let through when this class's log4net logger has debug
                    // enabled; otherwise Information is the floor.
                    l.SetMinimumLevel(Log.IsDebugEnabled ? LogLevel.Debug : LogLevel.Information);
                    l.Services.AddSingleton<ILoggerProvider, Log4NetProvider>();
                })
                .AddSingleton(boundRoutesService)
                .AddSingleton(controllers)
                .AddSingleton(routeBindings)
                .AddSingleton(requestContextBuilder)
                .AddSingleton(userAccessTokenService)
                .AddSingleton(consoleGateKeeper)
                .AddTransient<IActor, EdProLegacyRequestActor>()
                .AddPermissions(configuration, consoleAccessRights, applicationData)
                .ConfigureTaltetraClient(deviceId, organisationId, sharedSecret, enrollmentUrl, new ConnectionTokenProviderAdaptor(connectionTokenProvider))
                .ConfigureApiLocationOverride(configuration.DeviceApiOverride, configuration.DeviceApiUrl, configuration.DeviceEventsApiUrl));
        }

        public bool IsConnected { get; private set; }

        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private readonly object _connectingLock = new object();

        public void SendHeartbeat()
        {
        }

        public void Connect()
        {
            Log.InfoFormat("Connect via Server Mediator");

            // The lock and flag make concurrent or repeated calls start the host only once. If
            // Start throws, the exception leaves Connect with IsConnected still false and the
            // status unchanged.
            lock (_connectingLock)
            {
                if (!IsConnected)
                {
                    Start().GetAwaiter().GetResult();
                    IsConnected = true;
                    Status = new ConnectionStatus(StatusCode.Connected, StatusMessages.Connected);
                }
            }

            Log.InfoFormat("Finished Connecting via Server Mediator");
        }

        public void Disconnect()
        {
            Log.InfoFormat("Disconnect from Server Mediator");
            // Sets the not-running status even when there was no client to stop; the client
            // reference is kept.
            _client.Match(
                client => client.Stop().GetAwaiter().GetResult(),
                () => Log.Info("Unable to stop as Multi Tenancy Client is not initialised.")
            );
            IsConnected = false;
            Status = new ConnectionStatus(StatusCode.NotRunning, StatusMessages.NotRunning);
            Log.InfoFormat("Finished Disconnecting from Server Mediator");
        }

        private Task Start()
        {
            // Running on the thread pool means the awaited host start does not need the caller's
            // synchronization context, which the blocking GetResult in Connect would be holding.
            return Task.Run(async () =>
            {
                Log.Info("Starting TaltetraHost");
                _client = await _host.Start();
                Log.Info("Started TaltetraHost");
            });
        }

        public event Action CriticalError;

        public async Task SendEvent(ServerEvent serverEvent)
        {
            try
            {
                // The logged length counts characters of the JSON, not the bytes sent.
                var eventJson = JsonConvert.SerializeObject(serverEvent, Formatting.None);
                var encodedEvent = Encoding.UTF8.GetBytes(eventJson);
                Log.Info($"ServerEvent FilterId:{serverEvent.FilterId}, Data Len.: {eventJson.Length} (chars)");

                // Without a client the event is only logged and dropped. Any exception from
                // serializing or sending is logged and not rethrown, so callers never see a
                // failure.
                await _client.MatchAsync(
                    async client =>
                    {
                        await client.UsingLegacyClient(c => c.SendServerEvent(encodedEvent, true));
                        return true;
                    },
                    () =>
                    {
                        Log.Info("ServerEvent Unable to send as Device Client is not initialised. FilterId:" + serverEvent.FilterId);
                        return true;
                    }
                );
            }
            catch (Exception e)
            {
                Log.Error("SendEvent: ", e);
            }
        }

        public ConnectionStatus Status { get; private set; } = new ConnectionStatus(StatusCode.NotStarted, StatusMessages.NotStarted);

        #region IDisposable Support
        public void Dispose() => Disconnect();
        #endregion
    }
}
