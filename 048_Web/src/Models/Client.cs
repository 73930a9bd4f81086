/*
 * Online client entry sent to the web client; ClientsService fills it from the server's client
 * list.
 */
using Newtonsoft.Json;

namespace Web.Models
{
    public class Client
    {
        [JsonProperty("id")]
        public int Id { get; set; }

        [JsonProperty("sessionId")]
        public int SessionId { get; set; }

        [JsonProperty("userName")]
        public string UserName { get; set; }

        [JsonProperty("computerName")]
        public string ComputerName { get; set; }
    }
}
