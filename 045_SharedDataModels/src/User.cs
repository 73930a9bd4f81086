/*
 * User name together with the data origin it belongs to.
 */
using Newtonsoft.Json;
using SharedDataModels;

namespace SharedDataModels
{
    public class User
    {
        [JsonProperty("name")]
        public string Name { get; set; }

        /// <summary>
        /// Initialized so Origin is non-null when the JSON omits it.
        /// </summary>
        [JsonProperty("origin")]
        public DataOrigin Origin { get; set; } = new DataOrigin();
    }
}
