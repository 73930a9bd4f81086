/*
 * JSON shape of an organisation without an id; unlike OrganisationModel, region here is a plain
 * string rather than a nested RegionModel.
 */
using Newtonsoft.Json;

namespace Taltetra.Registry.Models
{
    public class CreateOrganisationModel
    {
        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("region")]
        public string Region { get; set; }

        [JsonProperty("architecture")]
        public Architecture Architecture { get; set; }

        [JsonProperty("active")]
        public bool Active { get; set; }

        [JsonProperty("licenses")]
        public string Licenses { get; set; }
    }
}
