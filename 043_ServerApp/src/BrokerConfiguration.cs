/*
 * Holds broker and school settings deserialized with Newtonsoft.Json, each field bound to a
 * snake_case JSON key. DefaultValueHandling.Populate makes a key absent from the JSON take the
 * value in the field's DefaultValue attribute, so input without provide_captures_only still yields
 * true. The hub port is kept as a string.
 */
using System.ComponentModel;
using Newtonsoft.Json;

namespace ServerApp
{
    public struct BrokerConfiguration
    {
        [DefaultValue("databroker.example")]
        [JsonProperty("address", DefaultValueHandling = DefaultValueHandling.Populate)]
        public string Address;
        [DefaultValue("443")]
        [JsonProperty("hub_port", DefaultValueHandling = DefaultValueHandling.Populate)]
        public string HubPort;
        [DefaultValue("")]
        [JsonProperty("school_id", DefaultValueHandling = DefaultValueHandling.Populate)]
        public string SchoolId;
        [DefaultValue("")]
        [JsonProperty("school_location", DefaultValueHandling = DefaultValueHandling.Populate)]
        public string Location;
        [DefaultValue("")]
        [JsonProperty("organisation_id", DefaultValueHandling = DefaultValueHandling.Populate)]
        public string OrganisationId;
        [DefaultValue(true)]
        [JsonProperty("provide_captures_only", DefaultValueHandling = DefaultValueHandling.Populate)]
        public bool ProvideCapturesOnly;
    }
}
