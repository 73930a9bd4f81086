using Newtonsoft.Json;

namespace Server.Models
{
    public class WorkstationLicenseStats
    {
        [JsonProperty("maxLicenses")]
        public int MaxLicenses { get; set; }
        [JsonProperty("connected")]
        public int Connected { get; set; }
        [JsonProperty("licensesInUse")]
        public int LicensesInUse { get; set; }
    }
}
