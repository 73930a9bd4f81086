/*
 * Data-transfer shapes for group endpoints, serialized with Newtonsoft.Json under the lowercase or
 * hyphenated names in their JsonProperty attributes. They cover a group's clients (as full records
 * or as ids only), client ids by status for a group, and group identity with optional members and
 * access rights.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using ApplicationDataDLL;

namespace Server.Controllers
{
    /// <summary>
    /// Response listing a group's clients as full ClientData records. ClientCount is assigned
    /// separately and is not computed from Clients.
    /// </summary>
    public class GroupClientsData
    {
        [JsonProperty("status")]
        public string Status;
        [JsonProperty("groupname")]
        public string GroupName;
        [JsonProperty("clientcount")]
        public int ClientCount;
        [JsonProperty("clients")]
        public IEnumerable<ClientData> Clients;
    }

    /// <summary>
    /// Same shape as GroupClientsData, but it carries only the client ids under "clientids".
    /// </summary>
    public class GroupClientIdsData
    {
        [JsonProperty("status")]
        public string Status;
        [JsonProperty("groupname")]
        public string GroupName;
        [JsonProperty("clientcount")]
        public int ClientCount;
        [JsonProperty("clientids")]
        public IEnumerable<int> ClientIds;
    }
    
    /// <summary>
    /// Client ids for a group keyed by its guid and a status-type string rather than by group name.
    /// </summary>
    public class GroupClientStatusData
    {
        [JsonProperty("groupguid")]
        public string GroupGuid;
        [JsonProperty("statustype")]
        public string StatusType;
        [JsonProperty("clientcount")]
        public int ClientCount;
        [JsonProperty("clientids")]
        public IEnumerable<int> ClientIds;
    }

    /// <summary>
    /// Base identity shared by group payloads. Subclass fields are written alongside these in the
    /// same flat JSON object.
    /// </summary>
    public class GroupIdentity
    {
        [JsonProperty("name")]
        public string Name;
        [JsonProperty("type")]
        public string Type;
        [JsonProperty("id")]
        public string Id;
        /// <summary>
        /// Omitted from the output when null, so an unset origin produces no "origin" key.
        /// </summary>
        [JsonProperty("origin", NullValueHandling = NullValueHandling.Ignore)]
        public string Origin;
    }
    
    /// <summary>
    /// Extends the identity with optional member and access-right lists, each left out of the JSON
    /// when null.
    /// </summary>
    public class GroupData : GroupIdentity
    {
        [JsonProperty("members", NullValueHandling = NullValueHandling.Ignore)]
        public IEnumerable<GroupMember> Members;

        [JsonProperty("access-rights", NullValueHandling = NullValueHandling.Ignore)]
        public IEnumerable<GroupAccessRights> AccessRights;

        [JsonProperty("memberCount", NullValueHandling = NullValueHandling.Ignore)]
        public int MemberCount;
    }

    public class GroupMember
    {
        [JsonProperty("name")]
        public string Name;

        /// <summary>
        /// StringEnumConverter writes the enum member's name instead of its numeric value.
        /// </summary>
        [JsonProperty("filter-type")]
        [JsonConverter(typeof(StringEnumConverter))]
        public FilterType FilterType;
    }

    public class GroupAccessRights
    {
        [JsonProperty("name")]
        public string Name;

        /// <summary>
        /// Rights use the nested clsExtendedGroupAccessRights type from ApplicationDataDLL and are
        /// serialized with that type's own shape.
        /// </summary>
        [JsonProperty("rights")]
        public clsGroupsAccess.clsExtendedGroupAccessRights Rights;
    }
}
