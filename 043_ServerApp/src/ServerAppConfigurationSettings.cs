/*
 * Carries the broker settings, which Json.NET reads and writes under the key "insight"; each new
 * instance starts with built-in defaults.
 */
using Newtonsoft.Json;

namespace ServerApp;

public class ServerAppConfigurationSettings
{
    [JsonProperty("insight")]
    public BrokerConfiguration BrokerConfiguration;
    
    public ServerAppConfigurationSettings()
    {
        BrokerConfiguration = new BrokerConfiguration
        {
            Address = "databroker.example",
            HubPort = "443",
            Location = "",
            OrganisationId = "",
            SchoolId = "",
            ProvideCapturesOnly = true,
        };
    }
}
