/*
 * JSON shape of an identified membership rule: the fields of CreateMembershipRuleModel plus a Guid
 * id.
 */
using System;
using Newtonsoft.Json;

namespace Taltetra.Registry.Models
{
    public class MembershipRuleModel : ITypedMembershipRuleModel
    {
        [JsonProperty("id")]
        public Guid Id { get; set; }

        [JsonProperty("type")]
        public MembershipRuleType Type { get; set; }

        /// <summary>
        /// Read according to Type, so either a domain or a username.
        /// </summary>
        [JsonProperty("value")]
        public string Value { get; set; }

        [JsonProperty("organisation")]
        public Guid Organisation { get; set; }
    }
}
