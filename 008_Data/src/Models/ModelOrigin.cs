/*
 * Names the source of a serialized model: organisation, organisation ID, server and database ID,
 * each under a camelCase JSON name.
 */
using Newtonsoft.Json;

namespace Data.Models
{
    public class ModelOrigin
    {
        [JsonProperty("organisation")]
        public string Organisation { get; set; }

        [JsonProperty("organisationId")]
        public string OrganisationId { get; set; }

        [JsonProperty("server")]
        public string Server { get; set; }

        [JsonProperty("databaseId")]
        public long DatabaseId { get; set; }
    }
}
