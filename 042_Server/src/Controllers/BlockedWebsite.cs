using Newtonsoft.Json;

namespace Server.Controllers
{
    public class BlockedWebsite
    {
        [JsonProperty("item")]
        public string Item { get; set; }
        [JsonProperty("creator")]
        public string Creator { get; set; }
        [JsonProperty("context")]
        public string Context { get; set; }
    }
}
