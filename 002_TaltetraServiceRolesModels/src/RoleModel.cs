/*
 * Describes a role within an organisation, with its name, creation time and permission list,
 * mapped to camelCase JSON names.
 */
using System.Collections.Generic;
using Taltetra.Service.Common.Models;
using Newtonsoft.Json;

namespace Taltetra.Service.Roles.Models
{
    public class RoleModel : ModelBase
    {
        [JsonProperty("organisationId")]
        public string OrganisationId;

        [JsonProperty("roleId")]
        public string RoleId;

        /// <summary>
        /// Kept as a string, so no date parsing happens during deserialization.
        /// </summary>
        [JsonProperty("creationTime")]
        public string CreationTime;

        [JsonProperty("name")]
        public string Name;

        [JsonProperty("permissions")]
        public List<PermissionModel> Permissions { get; set; }
    }
}
