/*
 * Renames incoming groups in place so their names do not clash, ignoring case, with each other or
 * with server groups that have a different GUID.
 */
using ApplicationDataDLL;
using ConnectionServiceClient;
using Group = SharedDataModels.Group;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Server.Services.GroupServices
{
    public class GroupNamingService : IGroupNamingService
    {
        private readonly IClsGroups _groups;
        public GroupNamingService(IClsGroups groups)
        {
            _groups = groups;
        }

        public void EnsureGroupsHaveUniqueNames(IEnumerable<Group> groups)
        {
            // Names are bucketed by their upper-cased form, so "Staff" and "STAFF" fall into one
            // bucket and are renamed together.
            var receivedGroupGroupedByName = groups.GroupBy(c => c.Name.ToUpper());
            var serverGroups = _groups.CopyOfGroupList;

            foreach (var grouping in receivedGroupGroupedByName)
            {
                if (GroupsNeedRenaming(serverGroups, grouping))
                {
                    CreateUniqueNamesForGroups(grouping);
                }
            }
        }

        private static bool GroupsNeedRenaming(IEnumerable<clsGroup> existingGroups, IGrouping<string,Group> grouping)
        {
            // A bucket needs renaming if it holds more than one group, or if a server group with a
            // different GUID has the same name ignoring case. A server group matching both name
            // and GUID is the same group and causes no rename.
            return grouping.Count() > 1 || existingGroups.Any(eg => GroupNameMatchesDifferentServerGroupWithSameName(grouping, eg));
        }

        private static bool GroupNameMatchesDifferentServerGroupWithSameName(IGrouping<string, Group> grouping, clsGroup existing)
        {
            return grouping.Any(g => existing.GroupNameAndType.GroupGUID != g.Id && String.Equals(existing.GroupNameAndType.GroupName, g.Name, StringComparison.CurrentCultureIgnoreCase));
        }

        /// <summary>
        /// Appends the Id in brackets, so "Staff" with Id "42" becomes "Staff (42)". Every group in
        /// the bucket is renamed, the first one included.
        /// </summary>
        private static void CreateUniqueNamesForGroups(IEnumerable<Group> groups) => groups.ToList().ForEach(group => group.Name = group.Name + " (" + group.Id + ")");
    }
}
