/*
 * One licence feature, given by display name and internal key; both JSON keys must be present,
 * though either may be null.
 */
using Newtonsoft.Json;

namespace DownloadService.RequestModel.Models
{
    [JsonObject(Title = "feature")]
    public class EndUserLicenceFeatureModel
    {
        [JsonProperty("name", Required = Required.AllowNull)]
        public string Name { get; set; }

        [JsonProperty("internalKey", Required = Required.AllowNull)]
        public string InternalKey { get; set; }
    }

}
