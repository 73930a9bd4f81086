using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;
using Definitions;
using TaltetraCommon;

namespace ApplicationDataDLL
{
    /// <summary>
    /// What one console user (or group of users) may do. The rights are public fields, so that the
    /// cloud permissions can set them by name.
    /// </summary>
    [Serializable]
    public class clsAccessRight2
    {
        [NonSerialized]
        internal clsApplicationData _applicationData;

        public string EntityName = "";
        public EntityType EntityType = EntityType.User;
        public bool IsCloudUser;
        public string CloudId = "";
        public string Revision = "";

        public bool FullAccess;
        public bool BasicConsole;
        public bool CanAccessTaltetraConsole;
        public bool AllowedToControl;
        public bool BypassRemoteControlSecurity;
        public bool CanUseAllowList;
        public bool CanUseBlockList;
        public int CanUseLogViewer;
        public PersonalGroupAccessType AllowedToAccessPersonalGroup = PersonalGroupAccessType.AllPersonalGroups;

        public List<clsGroupsAccess> GroupsConsoleCanAccess = new List<clsGroupsAccess>();
        public List<clsPolicyAccess> PoliciesConsoleCanAccess = new List<clsPolicyAccess>();

        public clsAccessRight2()
        {
        }

        /// <param name="applicationData">Whose groups a user with full access can open.</param>
        /// <param name="canAccessConsole">Whether the new user may open the console.</param>
        public clsAccessRight2(ref clsApplicationData applicationData, bool canAccessConsole)
        {
            _applicationData = applicationData;
            CanAccessTaltetraConsole = canAccessConsole;
        }

        /// <summary>The groups the user may open: all groups but personal ones with full access, else those granted.</summary>
        public List<clsGroupsAccess> GetListOfAccessibleGroups()
        {
            if (FullAccess && _applicationData?.Groups != null)
            {
                return _applicationData.Groups.CopyOfGroupList
                    .Where(g => !g.PersonalGroup)
                    .Select(g => new clsGroupsAccess(g.Name, AccessType.FullControl))
                    .ToList();
            }

            return GroupsConsoleCanAccess ?? new List<clsGroupsAccess>();
        }

        /// <summary>Whether the user may change the policies of a group: with full access, full access to the group, or that extended right.</summary>
        public bool AllowedToManageGroupPolicies(string groupName)
        {
            if (FullAccess)
                return true;
            var access = GetListOfAccessibleGroups().FirstOrDefault(g => g.GroupName == groupName);
            return access != null && (access.HasFullAccess || access.ExtendedAccessRights?.ManageGroupPolicies == AnswerType.Allow);
        }

        /// <summary>The groups of the list that the user has full access to.</summary>
        public IEnumerable<clsGroup> FilterOutGroupsThatAreNotManageable(List<clsGroup> groups)
        {
            if (FullAccess)
                return groups;
            var manageable = GetListOfAccessibleGroups().Where(a => a.HasFullAccess).Select(a => a.GroupName).ToList();
            return groups.Where(g => manageable.Contains(g.Name));
        }

        /// <summary>The groups of the list that the user may open.</summary>
        public IEnumerable<clsGroup> FilterOutGroupsThatAreNotVisable(List<clsGroup> groups)
        {
            var visible = GetListOfAccessibleGroups().Select(a => a.GroupName).ToList();
            return groups.Where(g => visible.Contains(g.Name));
        }

        /// <summary>Takes away the user's access to a group and to the group's default policies.</summary>
        public void RemoveGroupAccess(string groupName)
        {
            var policyNames = DefaultPolicies.Names(groupName).ToList();
            GroupsConsoleCanAccess?.RemoveAll(g => g.GroupName == groupName);
            PoliciesConsoleCanAccess?.RemoveAll(p => policyNames.Contains(p.PolicyName));
        }

        public clsAccessRight2 Clone()
        {
            var clone = clsXMLSerialise.DeSerialise<clsAccessRight2>(clsXMLSerialise.Serialise(this, null));
            clone._applicationData = _applicationData;
            return clone;
        }
    }

    /// <summary>A user's access to one group.</summary>
    [Serializable]
    public class clsGroupsAccess
    {
        public string GroupName;
        public AccessType AccessType;
        public clsExtendedGroupAccessRights ExtendedAccessRights = new clsExtendedGroupAccessRights();

        public clsGroupsAccess()
        {
        }

        public clsGroupsAccess(string groupName, AccessType accessType)
        {
            GroupName = groupName;
            AccessType = accessType;
        }

        /// <summary>Full control of the group, as opposed to access granted or assigned with extended rights.</summary>
        [XmlIgnore]
        public bool HasFullAccess
        {
            get { return AccessType == AccessType.FullControl || AccessType == AccessType.GroupAccessFull; }
        }

        /// <summary>The names of the policies the group has by default.</summary>
        public IEnumerable<string> GetDefaultGroupPolicies()
        {
            return DefaultPolicies.Names(GroupName);
        }

        /// <summary>What a user with access to a group may change in it.</summary>
        [Serializable]
        public class clsExtendedGroupAccessRights
        {
            public AnswerType ManageGroupName;
            public AnswerType ManageGroupMembers;
            public AnswerType ManageGroupPolicies;
            public AnswerType ManageGroupSettings;
            public AnswerType ManageGroupAccessRights;
            public AnswerType ManageGroupColour;
            public AnswerType ManageClassRoomLayout;
            public AnswerType DeleteGroup;
        }
    }

    /// <summary>A user's access to one policy.</summary>
    [Serializable]
    public class clsPolicyAccess
    {
        public string PolicyName;
        public AccessType AccessType;

        /// <summary>The group whose default policy this is; null for other policies.</summary>
        public string GetPolicyGroupName()
        {
            return DefaultPolicies.GroupName(PolicyName);
        }

        [XmlIgnore]
        public bool PolicyIsDefaultGroupPolicy
        {
            get { return GetPolicyGroupName() != null; }
        }
    }

    public interface IClsConsoleAccessRights
    {
        void AddAccessRight(clsAccessRight2 accessRight);
        bool RemoveFirstFound(Func<clsAccessRight2, bool> match);
        IEnumerable<(int Index, clsAccessRight2 Item)> Filter(Func<clsAccessRight2, bool> match);
    }

    /// <summary>The console access rights of all console users, kept in the server's settings.</summary>
    [Serializable]
    public class clsConsoleAccessRights : IClsConsoleAccessRights
    {
        private readonly object _lock = new object();

        /// <summary>Where set, every console user may open every group.</summary>
        public bool EveryonHasFullAccess { get; set; }

        public List<clsAccessRight2> AccessRights { get; set; } = new List<clsAccessRight2>();

        [XmlIgnore]
        public List<clsAccessRight2> CopyOfConsoleAccessRightsList
        {
            get { lock (_lock) return new List<clsAccessRight2>(AccessRights); }
        }

        /// <summary>The rights of the user this program runs as.</summary>
        [XmlIgnore]
        public clsAccessRight2 MyAppliedConsoleAccessRights
        {
            get { return GetAccessRightForEntity(Environment.UserName); }
        }

        public void AddAccessRight(clsAccessRight2 accessRight)
        {
            lock (_lock) AccessRights.Add(accessRight);
        }

        public bool RemoveFirstFound(Func<clsAccessRight2, bool> match)
        {
            lock (_lock)
            {
                var index = AccessRights.FindIndex(r => match(r));
                if (index < 0)
                    return false;
                AccessRights.RemoveAt(index);
                return true;
            }
        }

        public IEnumerable<(int Index, clsAccessRight2 Item)> Filter(Func<clsAccessRight2, bool> match)
        {
            return CopyOfConsoleAccessRightsList.Select((r, i) => (Index: i, Item: r)).Where(r => match(r.Item)).ToList();
        }

        public clsAccessRight2 GetAccessRightForEntity(string entityName)
        {
            return FirstOrDefault(r => string.Equals(r.EntityName, entityName, StringComparison.OrdinalIgnoreCase));
        }

        public IEnumerable<clsGroupsAccess> GetAccessibleGroupsForEntity(string entityName)
        {
            return GetAccessRightForEntity(entityName)?.GetListOfAccessibleGroups() ?? new List<clsGroupsAccess>();
        }

        public bool Any(Func<clsAccessRight2, bool> match)
        {
            return CopyOfConsoleAccessRightsList.Any(match);
        }

        public clsAccessRight2 FirstOrDefault(Func<clsAccessRight2, bool> match)
        {
            return CopyOfConsoleAccessRightsList.FirstOrDefault(match);
        }

        public void ForEach(Action<clsAccessRight2> action)
        {
            CopyOfConsoleAccessRightsList.ForEach(action);
        }
    }
}
