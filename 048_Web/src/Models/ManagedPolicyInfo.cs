/*
 * Name, version, format version and identifier of a managed policy, copied by
 * ManagedPoliciesService from the server's loaded policies.
 */
using System;
using Newtonsoft.Json;

namespace Web.Models
{
    public class ManagedPolicyInfo
    {
        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("version")]
        public int Version { get; set; }

        [JsonProperty("formatVersion")]
        public int FormatVersion { get; set; }

        [JsonProperty("guid")]
        public Guid GUID { get; set; }

    }
}
