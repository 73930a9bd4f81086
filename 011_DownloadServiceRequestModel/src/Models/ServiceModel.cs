/*
 * Base that carries the OAuth client id and secret in the JSON body as clientId and clientSecret.
 */
using Newtonsoft.Json;

namespace DownloadService.RequestModel.Models
{
    public abstract class ServiceModel
    {
        [JsonProperty("clientId", Required = Required.AllowNull)]
        public string ClientId { get; set; }

        [JsonProperty("clientSecret", Required = Required.AllowNull)]
        public string ClientSecret { get; set; }
    }
}
