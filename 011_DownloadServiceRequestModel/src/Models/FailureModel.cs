/*
 * The failure code and message that a licence reply carries in its failure field.
 */
using Newtonsoft.Json;

namespace DownloadService.RequestModel.Models
{
    [JsonObject("failure")]
    public class FailureModel
    {
        [JsonProperty("code", Required = Required.AllowNull)]
        public string Code { get; set; }

        [JsonProperty("message", Required = Required.AllowNull)]
        public string Message { get; set; }
    }
}
