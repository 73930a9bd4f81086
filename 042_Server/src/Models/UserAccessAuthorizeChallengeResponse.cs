using Newtonsoft.Json;

namespace Server.Models
{
    public class UserAccessAuthorizeChallengeResponse
    {
        [JsonProperty("token")]
        public string Token { get; set; }
        [JsonProperty("expiry")]
        public long Expiry { get; set; }
    }
}
