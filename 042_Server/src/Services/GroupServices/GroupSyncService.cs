/*
 * Applies a full group sync request. Incoming groups already on the server are updated, stale
 * Google groups are cleaned up, the listed IDs are deleted, and the remaining groups are created.
 * The access rights from each stage collect in one list, merged by EntityName so that a later
 * stage's right for an entity replaces an earlier one. The list is committed through the access
 * service in a single call at the end. The response returned is the one from group creation.
 */
using System;
using ApplicationDataDLL;
using log4net;
using Server.ModelConverters;
using ConnectionServiceClient;
using ApiResponse = ConnectionServiceClient.ApiResponse;
using SharedDataModels;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace Server.Services.GroupServices
{
    internal static class ClsAccessRightsListExtensions
    {
        /// <summary>
        /// Each incoming right replaces the first right with an equal EntityName, or is appended if
        /// none matches. E.g. original [A1, B1] merged with [B2, C2] gives [A1, B2, C2]. The
        /// EntityName comparison is case-sensitive.
        /// </summary>
        public static void AddOrReplaceByEntityName(this List<clsAccessRight2> originalRights, List<clsAccessRight2> accessRights)
        {
            foreach (var newRight in accessRights)
                if (originalRights.Any(r => r.EntityName.Equals(newRight.EntityName)))
                {
                    var index = originalRights.FindIndex(r => r.EntityName.Equals(newRight.EntityName));
                    originalRights[index] = newRight;
                }
                else
                {
                    originalRights.Add(newRight);
                }
        }
    }

    public class GroupSyncService : IGroupSyncService
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly IClsGroups _groups;
        private readonly IGroupAccessService _groupAccessService;
        private readonly IGroupNamingService _groupNamingService;
        private readonly IGroupCreationService _groupCreationService;
        private readonly IGroupDeletionService _groupDeletionService;
        private readonly ClsGroupsBuilder _clsGroupsBuilder;

        public GroupSyncService(IClsGroups groups,
            ClsGroupsBuilder groupsBuilder,
            IGroupCreationService groupCreationService,
            IGroupAccessService groupAccessService,
            IGroupNamingService groupNamingService,
            IGroupDeletionService groupDeletionService)
        {
            _groups = groups;
            _groupCreationService = groupCreationService;
            _groupAccessService = groupAccessService;
            _groupNamingService = groupNamingService;
            _groupDeletionService = groupDeletionService;
            _clsGroupsBuilder = groupsBuilder;
        }

        public ApiResponse SyncGroups(GroupSyncRequest request, string requestingUser)
        {
            Log.Info("Starting SyncGroups for user: " + requestingUser);
            var requestedGroups = request.Groups;

            // Null entries are stripped from UsersWithAccess, and Members entries lacking an
            // Identifier or FilterType are dropped, before any stage reads these lists.
            foreach (var group in requestedGroups)
            {
                var updatedMembers = new List<string>();
                foreach (var member in group.UsersWithAccess)
                {
                    if (member != null)
                        updatedMembers.Add(member);
                }
                group.UsersWithAccess = updatedMembers;

                var updatedGroupMembers = new List<Member>();
                foreach (var groupMembers in group.Members)
                    if (groupMembers != null && groupMembers.Identifier != null && groupMembers.FilterType != null)
                        updatedGroupMembers.Add(groupMembers);
                group.Members = updatedGroupMembers;
            }

            var accessRights = new List<clsAccessRight2>();

            Log.Info("SyncGroups request contains " + requestedGroups.Count().ToString() + " groups.");
            
            // A group counts as existing when its Id equals a server group GUID. All others go to
            // creation, including Ids repeated in the request, and CreateGroups filters them
            // further.
            var existingGroups = requestedGroups
                .Where(g => _groups.CopyOfGroupList.Any(sg => sg.GroupNameAndType.GroupGUID == g.Id))
                .ToList();

            var newGroups = requestedGroups
                .Except(existingGroups)
                .ToList();

            // Only existing groups are renamed here. New groups are renamed inside CreateGroups
            // after its own filtering.
            _groupNamingService.EnsureGroupsHaveUniqueNames(existingGroups);

            Log.Info("SyncGroups, existing Groups: " + existingGroups.Count.ToString());
            accessRights.AddOrReplaceByEntityName(UpdateExistingGroups(existingGroups, accessRights));

            Log.Info("SyncGroups cleaning stale groups.");
            // Stale cleanup receives the rights gathered so far. Group deletion runs after
            // UpdateStaleGoogleGroups has returned its rights.
            accessRights.AddOrReplaceByEntityName(CleanUpStaleGroups(request, requestingUser, accessRights).ToList());

            Log.Info("SyncGroups Creating Groups.");
            // Creation is given the accumulated rights, so new grants are derived against them.
            var groupCreationResponseObject = _groupCreationService.CreateGroups(newGroups, accessRights);
            accessRights.AddOrReplaceByEntityName(groupCreationResponseObject.Rights);

            Log.Info("SyncGroups: About to add rights via injector, count = " + accessRights.Count.ToString());

            _groupAccessService.AddAccessRightsWithInjector(accessRights);

            Log.Info("Finished SyncGroups for user: " + requestingUser);
            return groupCreationResponseObject.Response;
        }

        private IEnumerable<clsAccessRight2> CleanUpStaleGroups(GroupSyncRequest request, string requestingUser, List<clsAccessRight2> existingAccessRights)
        {
            // Ids are taken from every incoming group, existing and new alike.
            var groupIDs = request.Groups.Select(g => g.Id).ToList();
            var result = _groupAccessService.UpdateStaleGoogleGroups(requestingUser, groupIDs, _groups, existingAccessRights);
            _groupDeletionService.DeleteGroups(request.GroupIDsToDelete);
            return result;
        }

        private void UpdateGroupName(string savedName, string updatedName)
        {
            // Uses ordinal comparison, so a change of case only still calls RenameGroup.
            if (savedName != updatedName)
            {
                _groups.RenameGroup(savedName, updatedName);
            }
        }

        private List<clsAccessRight2> UpdateExistingGroups(List<Group> groupsToUpdate,
            List<clsAccessRight2> existingAccessRights)
        {
            // Each group's update starts from the rights returned for the previous group, so the
            // rights chain through the loop.
            var accessRights = existingAccessRights;
            foreach (var group in groupsToUpdate)
            {
                // Members and rights are updated under the saved name before the rename, since
                // these calls identify the group by savedGroup.Name.
                var savedGroup = _groups.GroupFromGuid(group.Id);
                UpdateGroupMembers(group, savedGroup);
                accessRights = _groupAccessService.UpdateAccessRightsForGroup(group, savedGroup.Name, accessRights).ToList();
                UpdateGroupName(savedGroup.Name, group.Name);
            }

            // One save covers all member and name changes, and nothing is saved when no existing
            // groups were sent.
            if (groupsToUpdate.Any()) _groups.SaveChanges();

            return accessRights;
        }

        private void UpdateGroupMembers(Group group, clsGroup savedGroup)
        {
            RemoveMembersNotInUpdatedGroup(group, savedGroup);
            AddNewlyAddedUsersToGroup(group, savedGroup);
        }

        /// <summary>
        /// Removes each saved member whose MemberName matches no incoming Identifier, using exact
        /// string equality.
        /// </summary>
        private void RemoveMembersNotInUpdatedGroup(Group updatedGroup, clsGroup savedGroup)
        {
            var newMembers = updatedGroup.Members.Select(ugm => ugm.Identifier);
            var membersToRemove = savedGroup.GroupMembers.Where(em => !newMembers.Contains( em.MemberName)).ToList();

            if (membersToRemove.Any())
            {
                _groupAccessService.RemoveStaleGroupMembersFromGroup(savedGroup.Name, membersToRemove);
            }
        }

        private void AddNewlyAddedUsersToGroup(Group group, clsGroup savedGroup)
        {
            // Incoming members are converted using the group's origin and kept only if no saved
            // member has the same MemberName, so members already present are not added again.
            var newMembers = _clsGroupsBuilder.BuildGroupMembersFromRequest(group.Members, group.Origin).Where(g => savedGroup.GroupMembers.All(sgm => sgm.MemberName != g.MemberName)).ToList();

            if (newMembers.Any())
            {
                _groupAccessService.AddNewGroupMembersToGroup(savedGroup.Name, newMembers);
            }
        }
    }
}
