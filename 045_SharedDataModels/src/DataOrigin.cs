/*
 * Records which server and establishment a piece of data came from.
 */
using Newtonsoft.Json;

namespace SharedDataModels
{
    public class DataOrigin
    {
        [JsonProperty("server")]
        public string Server { get; set; }

        [JsonProperty("establishmentName")]
        public string EstablishmentName { get; set; }
    }
}
