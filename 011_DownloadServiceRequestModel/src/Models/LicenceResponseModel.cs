/*
 * Base for licence replies, holding a status string and optional failure details.
 */
using Newtonsoft.Json;

namespace DownloadService.RequestModel.Models
{
    public abstract class LicenceResponseModel
    {
        /// <summary>
        /// The setters are protected, but Json.NET still fills them because the JsonProperty
        /// attribute marks them.
        /// </summary>
        [JsonProperty("status", Required = Required.AllowNull)]
        public string Status { get; protected set; }

        [JsonProperty("failure", NullValueHandling = NullValueHandling.Ignore)]
        public FailureModel Failure { get; protected set; }
    }
}
