/*
 * Screenshot payload carrying inline data as a string and a URI.
 */
using Newtonsoft.Json;

namespace SharedDataModels
{
    public class ScreenshotData
    {
        [JsonProperty("data")]
        public string Data { get; set; }

        [JsonProperty("uri")]
        public string Uri { get; set; }
    }
}
