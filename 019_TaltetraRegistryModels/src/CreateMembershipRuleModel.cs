/*
 * JSON shape of a membership rule without an id, pairing a rule type and value with an
 * organisation Guid.
 */
using Newtonsoft.Json;
using System;

namespace Taltetra.Registry.Models
{
    public class CreateMembershipRuleModel : ITypedMembershipRuleModel
    {
        [JsonProperty("type")]
        public MembershipRuleType Type { get; set; }

        [JsonProperty("value")]
        public string Value { get; set; }

        [JsonProperty("organisation")]
        public Guid Organisation { get; set; }
    }
}
