/*
 * One module of a licensed product, given by display name and internal key, with its features.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace DownloadService.RequestModel.Models
{
    [JsonObject(Title = "module")]
    public class EndUserLicenceModuleModel
    {
        [JsonProperty("name", Required = Required.AllowNull)]
        public string Name { get; set; }

        [JsonProperty("internalKey", Required = Required.AllowNull)]
        public string InternalKey { get; set; }

        /// <summary>
        /// Left null, not empty, when the reply has no features or sends null.
        /// </summary>
        [JsonProperty("features", NullValueHandling = NullValueHandling.Ignore)]
        public IEnumerable<EndUserLicenceFeatureModel> Features { get; set; }
    }

}
