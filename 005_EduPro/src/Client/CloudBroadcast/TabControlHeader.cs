using Newtonsoft.Json;

namespace Client.CloudBroadcast
{
    public class TabControlHeader
    {
        [JsonProperty("type")] public string Type { get; set; }

        [JsonProperty("targetclientid")] public string TargetClientId { get; set; }

        [JsonProperty("connectionid")] public string ConnectionId { get; set; }

        [JsonProperty("authenticationtoken")] public string AuthenticationToken { get; set; }
    }
}
