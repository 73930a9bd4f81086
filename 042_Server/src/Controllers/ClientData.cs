using Newtonsoft.Json;

namespace Server.Controllers
{
    public class ClientData
    {
        [JsonProperty("id")]
        public int Id;
        [JsonProperty("user")]
        public string User;
        [JsonProperty("userfullname")]
        public string UserFullName;
        [JsonProperty("computer")]
        public string Computer;
        [JsonProperty("status")]
        public string Status;
        [JsonProperty("version")]
        public string Version;
        [JsonProperty("operatingsystem")]
        public string OperatingSystem;
    }
}
