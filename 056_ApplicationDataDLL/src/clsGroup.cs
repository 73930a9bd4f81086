using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;
using Definitions;
using TaltetraCommon;

namespace ApplicationDataDLL
{
    /// <summary>
    /// A group of clients (computers or users) with the policies that apply to its members. The
    /// server keeps all groups in Data/Groups.xml through clsGroups.
    /// </summary>
    [Serializable]
    public class clsGroup
    {
        /// <summary>Remote viewing setting of a group, kept in its policies' settings lists.</summary>
        public enum RemoteViewingAllowed
        {
            Yes_Allow,
            Yes_Auto_Allow,
            No_Deny,
        }

        [NonSerialized]
        private clsApplicationData _applicationData;

        public clsGroup()
        {
        }

        public clsGroup(clsApplicationData applicationData)
        {
            _applicationData = applicationData;
        }

        /// <summary>The application data whose policies the group's settings are read from.</summary>
        [XmlIgnore]
        public clsApplicationData ApplicationData
        {
            get { return _applicationData; }
            set { _applicationData = value; }
        }

        public clsGroupNameAndType GroupNameAndType { get; set; } = new clsGroupNameAndType();

        public List<clsGroupMember> GroupMembers { get; set; } = new List<clsGroupMember>();

        public List<clsGroupPolicy> GroupPolicies { get; set; } = new List<clsGroupPolicy>();

        public bool IsPinGroup { get; set; }

        public bool PersonalGroup { get; set; }

        public clsLesson Lesson { get; set; }

        [XmlIgnore]
        public string Name
        {
            get { return GroupNameAndType?.GroupName; }
            set { GroupNameAndType.GroupName = value; }
        }

        [XmlIgnore]
        public string GroupGuid
        {
            get { return GroupNameAndType?.GroupGUID; }
            set { GroupNameAndType.GroupGUID = value; }
        }

        /// <summary>The group as the text that is sent to consoles and clients.</summary>
        public string GroupAsString()
        {
            return clsXMLSerialise.Serialise(this, null);
        }

        /// <summary>Class room groups are the ones the Clever import makes.</summary>
        public bool IsCleverGroup()
        {
            return GroupNameAndType?.GroupType == GroupType.ClassRoom;
        }

        /// <summary>
        /// The remote viewing setting of the group: the first RemoteViewAndControlAllowed setting in
        /// the group's policies that are in force; allowed where none sets it.
        /// </summary>
        public RemoteViewingAllowed IsRemoteViewingAllowed()
        {
            var policies = _applicationData?.Policies;
            if (policies == null || GroupPolicies == null)
                return RemoteViewingAllowed.Yes_Allow;

            foreach (var groupPolicy in GroupPolicies.Where(p => p.PolicyStatus == PolicyState.Enabled))
            {
                var setting = policies.FindPolicy(groupPolicy.PolicyName)?.SettingsList?
                    .FirstOrDefault(s => s.SettingType == GroupSettingType.RemoteViewAndControlAllowed);
                if (setting != null && Enum.TryParse(setting.SettingParamaters, true, out RemoteViewingAllowed value))
                    return value;
            }

            return RemoteViewingAllowed.Yes_Allow;
        }

        /// <summary>The name and type of a group</summary>
        [Serializable]
        public class clsGroupNameAndType
        {
            public string GroupGUID { get; set; }

            public string GroupName { get; set; }

            public GroupType GroupType { get; set; }

            public GroupOrigin GroupOrigin { get; set; }
        }

        /// <summary>One member of a group</summary>
        [Serializable]
        public class clsGroupMember
        {
            public string MemberName { get; set; }

            public FilterType MemberFilterType { get; set; }

            /// <summary>Minutes since the epoch at which the member is taken out of the group, -1 for never.</summary>
            public int MemberRemoveAtTime { get; set; } = -1;

            public string MemberWhyAdded { get; set; }
        }
    }

    /// <summary>A policy a group uses, by name, and whether it is in force.</summary>
    [Serializable]
    public class clsGroupPolicy
    {
        public string PolicyName { get; set; }

        public string ManagedPolicyUuid { get; set; }

        public PolicyState PolicyStatus { get; set; }

        [XmlIgnore]
        public bool IsManagedPolicy
        {
            get { return !string.IsNullOrEmpty(ManagedPolicyUuid); }
        }

        /// <summary>The values of the named properties; none where no names are given.</summary>
        public Dictionary<string, object> GetProperties(IEnumerable<string> propertyNames)
        {
            return PropertyValues.Of(this, propertyNames);
        }
    }

    /// <summary>A lesson running in a group: until when, and what it changed.</summary>
    [Serializable]
    public class clsLesson
    {
        public DateTime LessonExpiry { get; set; }

        public HashSet<string> AllowedWebsites { get; set; } = new HashSet<string>();

        public HashSet<string> BlockedWebsites { get; set; } = new HashSet<string>();

        /// <summary>Clients the lesson added to other groups, by the other group's id.</summary>
        [XmlIgnore]
        public Dictionary<string, HashSet<int>> ClientsAddedToOtherGroups { get; set; } = new Dictionary<string, HashSet<int>>();

        /// <summary>Clients the lesson removed from other groups, by the other group's id.</summary>
        [XmlIgnore]
        public Dictionary<string, HashSet<int>> ClientsRemovedFromOtherGroups { get; set; } = new Dictionary<string, HashSet<int>>();

        [XmlArray("ClientsAddedToOtherGroups")]
        public GroupClients[] ClientsAddedToOtherGroupsList
        {
            get { return GroupClients.FromDictionary(ClientsAddedToOtherGroups); }
            set { ClientsAddedToOtherGroups = GroupClients.ToDictionary(value); }
        }

        [XmlArray("ClientsRemovedFromOtherGroups")]
        public GroupClients[] ClientsRemovedFromOtherGroupsList
        {
            get { return GroupClients.FromDictionary(ClientsRemovedFromOtherGroups); }
            set { ClientsRemovedFromOtherGroups = GroupClients.ToDictionary(value); }
        }

        /// <summary>One entry of the client dictionaries as Groups.xml stores it.</summary>
        [Serializable]
        public class GroupClients
        {
            public string GroupId { get; set; }

            public int[] ClientIds { get; set; }

            internal static GroupClients[] FromDictionary(Dictionary<string, HashSet<int>> dictionary)
            {
                return dictionary?.Select(kvp => new GroupClients { GroupId = kvp.Key, ClientIds = kvp.Value.ToArray() }).ToArray();
            }

            internal static Dictionary<string, HashSet<int>> ToDictionary(GroupClients[] entries)
            {
                return (entries ?? new GroupClients[0]).ToDictionary(e => e.GroupId, e => new HashSet<int>(e.ClientIds ?? new int[0]));
            }
        }
    }

    /// <summary>The policies every group has, named after the group.</summary>
    public static class DefaultPolicies
    {
        private const string AllowListSuffix = " Allow List>";
        private const string BlockListSuffix = " Block List>";

        public static IEnumerable<string> Names(string groupName)
        {
            return new[] { "<" + groupName + AllowListSuffix, "<" + groupName + BlockListSuffix };
        }

        /// <summary>The group a default policy belongs to; null for a policy of another name.</summary>
        public static string GroupName(string policyName)
        {
            if (policyName == null || !policyName.StartsWith("<"))
                return null;
            foreach (var suffix in new[] { AllowListSuffix, BlockListSuffix })
            {
                if (policyName.EndsWith(suffix))
                    return policyName.Substring(1, policyName.Length - 1 - suffix.Length);
            }
            return null;
        }
    }
}
