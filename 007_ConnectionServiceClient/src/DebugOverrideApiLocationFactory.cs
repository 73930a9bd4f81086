/*
 * Supplies fixed device API endpoints instead of looking them up per device. The factory builds
 * one ApiLocations from the two URLs given at construction. The extension method returns the
 * service collection it receives.
 */
using System.Reflection;
using System.Threading.Tasks;
using Taltetra.Device.Client;
using LanguageExt;
using log4net;
using Microsoft.Extensions.DependencyInjection;
using static LanguageExt.Prelude;

namespace ConnectionServiceClient {
    public class DebugOverrideApiLocationFactory : IDeviceApiLocationsFactory
    {
        private IDeviceApiLocations Locations { get; }

        public DebugOverrideApiLocationFactory(string deviceUrl, string deviceEventsUrl)
        {
            Locations = new ApiLocations(deviceUrl, deviceEventsUrl);
        }

        /// <summary>
        /// Ignores the identity and returns the same Some-wrapped locations as an already-completed
        /// task, so every device resolves to the two configured URLs, even when they are null.
        /// </summary>
        public Task<Option<IDeviceApiLocations>> GetApiLocations(IDeviceIdentity identity)
        {
            return Task.FromResult(Some(Locations));
        }

        private class ApiLocations : IDeviceApiLocations
        {
            public ApiLocations(string deviceServiceUrl, string deviceEventServiceUrl)
            {
                DeviceServiceUrl = deviceServiceUrl;
                DeviceEventServiceUrl = deviceEventServiceUrl;
            }
            public string DeviceServiceUrl { get; }
            
            public string DeviceEventServiceUrl { get; }
        }
    }

    public static class DebugOverrideApiLocationExtensions {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod()?.DeclaringType);

        public static IServiceCollection ConfigureApiLocationOverride(this
            IServiceCollection collection,
            bool shouldOverrideApis,
            string deviceApiUrl,
            string deviceEventsApiUrl) => collection;
                
    }
}
