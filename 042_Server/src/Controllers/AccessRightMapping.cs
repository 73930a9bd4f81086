using Newtonsoft.Json;

namespace Server.Controllers
{
    public class AccessRightMapping
    {
        [JsonProperty("feature")]
        public string Feature { get; set; }
        [JsonProperty("edProPropertyName")]
        public string EdProPropertyName { get; set; }
    }
}
