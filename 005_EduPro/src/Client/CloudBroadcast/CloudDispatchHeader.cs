using Newtonsoft.Json;

namespace Client.CloudBroadcast
{
    public class CloudDispatchHeader
    {
        [JsonProperty("type")] public string Type { get; set; }

        [JsonProperty("id")] public string Id { get; set; }
        
        [JsonProperty("timestamp")] public long Timestamp { get; set; }
        
        [JsonProperty("clientId")] public string ClientId { get; set; }
        
        [JsonProperty("authenticationtoken")] public string AuthenticationToken { get; set; }
    }
}
