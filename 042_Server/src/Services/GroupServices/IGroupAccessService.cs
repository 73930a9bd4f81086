using System;
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using Definitions;
using GarneRo.Core;
using SharedDataModels;
using Server.CleverService;
using static ApplicationDataDLL.clsGroupsAccess;

namespace Server.Services.GroupServices
{
    public interface IGroupAccessService
    {
        IEnumerable<clsAccessRight2> CreateModifiedAccessRights( Dictionary<string, List<string>> usersToGroupsMap, List<clsAccessRight2> existingAccessRights);
        IEnumerable<clsAccessRight2> UpdateAccessRightsForGroup(Group group, string savedGroupName, List<clsAccessRight2> existingAccessRights);
        void AddAccessRightsWithInjector(List<clsAccessRight2> rights);
        List<clsAccessRight2> UpdateStaleGoogleGroups(string entityName, IEnumerable<string> googleIdsWithAccess, IClsGroups existingGroups, List<clsAccessRight2> existingAccessRights);
        void AddNewGroupMembersToGroup(string savedGroupName, IEnumerable<clsGroup.clsGroupMember> newMembers);
        void RemoveStaleGroupMembersFromGroup(string savedGroupName, IEnumerable<clsGroup.clsGroupMember> groupMembersToRemove);
    }
}
