/*
 * Event payload sent to the server with fixed JSON names; for example, FilterId is written as
 * "filterid".
 */
using Newtonsoft.Json;

namespace ConnectionServiceClient
{
    public class ServerEvent
    {
        [JsonProperty("filterid")]
        public string FilterId;

        [JsonProperty("filtertype")]
        public string FilterType;
        [JsonProperty("sequenceno")]
        public int SequenceNumber;
        [JsonProperty("data")]
        public object Data;
        [JsonProperty("licenseKey")]
        public string LicenseKey;
    }
}
