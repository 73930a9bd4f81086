// Stands in for the hosting of the maker's cloud device SDK (Taltetra.Device.Client.Hosting): ConfigureTaltetraClient
// registers the device's identity and where it enrols (the stand-in enrols nobody, so the shared secret goes unused);
// TaltetraHost builds the services, finds the device API, starts the actors and the client that carries their
// requests and events (see Client.cs).
using System;
using System.Linq;
using System.Threading.Tasks;
using LanguageExt;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Taltetra.Device.Client.Actors;

namespace Taltetra.Device.Client.Hosting
{
    public static class TaltetraClientServiceCollectionExtensions
    {
        public static IServiceCollection ConfigureTaltetraClient(this IServiceCollection services, string deviceId,
            string organisationId, string sharedSecret, string enrollmentUrl, IConnectionTokenStore tokenStore) =>
            services.AddSingleton(new TaltetraClientOptions
            {
                DeviceId = deviceId,
                OrganisationId = organisationId,
                EnrollmentUrl = enrollmentUrl,
                TokenStore = tokenStore
            });
    }

    public class TaltetraHost
    {
        private readonly Action<IServiceCollection> _configure;

        public TaltetraHost(Action<IServiceCollection> configure) => _configure = configure;

        /// <summary>Starts the device client; None where it is not configured or no device API is found.</summary>
        public async Task<Option<ITaltetraClient>> Start()
        {
            var services = new ServiceCollection();
            services.AddLogging();
            _configure(services);
            var provider = services.BuildServiceProvider();
            var logger = provider.GetRequiredService<ILoggerFactory>().CreateLogger<TaltetraHost>();
            var options = provider.GetService<TaltetraClientOptions>();
            if (string.IsNullOrEmpty(options?.DeviceId))
            {
                logger.LogError("The device client is not configured");
                return Option<ITaltetraClient>.None;
            }

            var identity = new DeviceIdentity { DeviceId = options.DeviceId, OrganisationId = options.OrganisationId };
            var locationsFactory = provider.GetService<IDeviceApiLocationsFactory>() ?? new EnrollmentApiLocationsFactory(options);
            var locations = await locationsFactory.GetApiLocations(identity);
            if (locations.IsNone)
            {
                logger.LogError($"{identity.DeviceId}: no device API found");
                return Option<ITaltetraClient>.None;
            }

            var actors = provider.GetServices<IActor>().ToArray();
            var client = new TaltetraClient(identity, locations.IfNone(() => null), options.TokenStore,
                actors.OfType<IReceiveDeviceMessages>().ToArray(), provider.GetRequiredService<ILoggerFactory>().CreateLogger<TaltetraClient>());
            foreach (var actor in actors)
            {
                if (actor is IUseLegacyRequests legacy)
                    await legacy.Initialise(identity, client, client);
                await actor.Start();
                logger.LogInformation($"{identity.DeviceId}: started {actor.Name}");
            }
            client.StartPolling();
            return Option<ITaltetraClient>.Some(client);
        }
    }
}
