/*
 * Mutable settings that describe how the client reaches and authenticates with the connection
 * service, with feature switches grouped in a nested object.
 */
namespace ConnectionServiceClient
{
    public class Toggles
    {
        public bool Permissions { get; set; }
    }

    public class Configuration
    {
        public string LicenseKey { get; set; }
        /// <summary>
        /// Used unless a caller assigns another URL.
        /// </summary>
        public string ServiceUrl { get; set; } = "https://connection.service.example/";
        public string Version { get; set; }
        public bool MtaEnabled { get; set; }
        /// <summary>
        /// Starts as a new instance, so Toggles.Permissions can be read without a null check unless
        /// a caller assigns null.
        /// </summary>
        public Toggles Toggles { get; set; } = new Toggles();
        
        public string OrganisationId { get; set; }
        public string EnrollmentUrl { get; set; }
        public string SharedSecret { get; set; }

        public bool DeviceApiOverride { get; set; }
        public string DeviceApiUrl { get; set; }
        public string DeviceEventsApiUrl { get; set; }
    }
}
