/*
 * JSON shape of a region: string id and name plus connection service and device endpoint settings.
 */
using Newtonsoft.Json;

namespace Taltetra.Registry.Models
{
    public class RegionModel
    {
        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        /// <summary>
        /// Only the JsonProperty names tie these properties to the short JSON keys, so the C# names
        /// can be renamed.
        /// </summary>
        [JsonProperty("consvcurl")]
        public string ConnectionServiceUrl { get; set; }

        [JsonProperty("consvcid")]
        public string ConnectionServiceId { get; set; }

        [JsonProperty("devapiurl")]
        public string DeviceApiUrl { get; set; }

        [JsonProperty("devevturl")]
        public string DeviceEventsUrl { get; set; }
    }
}
