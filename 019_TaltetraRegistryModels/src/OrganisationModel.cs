/*
 * JSON shape of an organisation with its id, nested region details, active flag, licenses string
 * and architecture.
 */
using System;
using Newtonsoft.Json;

namespace Taltetra.Registry.Models
{
    public class OrganisationModel
    {
        /// <summary>
        /// Sentinel with Id set to Guid.Empty; all other properties keep their defaults, so Name is
        /// null and Active is false.
        /// </summary>
        public static readonly OrganisationModel Empty = new OrganisationModel { Id = Guid.Empty };

        [JsonProperty("id")]
        public Guid Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("region")]
        public RegionModel Region { get; set; }

        [JsonProperty("active")]
        public bool Active { get; set; }

        [JsonProperty("licenses")]
        public string Licenses { get; set; }

        [JsonProperty("architecture")]
        public Architecture Architecture { get; set; }
    }
}
