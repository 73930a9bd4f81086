/*
 * Grants and revokes console users' access to groups by editing clsAccessRight2 objects, and
 * passes group and membership changes on to a GroupsInjector. Callers pass a list of existing
 * rights. Lookups search that list first and fall back to a fresh set from the injected delegate,
 * matching entity names case-insensitively. Usernames are compared through
 * IConsoleUserSearch.FindConsoleUsername, and admin users from the SIS configuration are added to
 * the groups being granted. Rights that are found are modified in place and returned, so callers
 * get back the same objects that they or the delegate supplied, now carrying the new group and
 * policy entries.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using ApplicationDataDLL;
using Definitions;
using GarneRo.Core;
using log4net;
using SharedDataModels;
using Server.CleverService;
using static ApplicationDataDLL.clsGroupsAccess;

namespace Server.Services.GroupServices
{
    public class GroupAccessService : IGroupAccessService
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private readonly GroupsInjector _groupsInjector;
        private readonly IConsoleUserSearch _consoleUserSearch;
        private readonly ISisConfigurationPersister _sisConfigurationPersister;
        /// <summary>
        /// Called again on every fallback lookup and never cached, so each miss in the caller's
        /// list reads the current rights anew.
        /// </summary>
        private readonly Func<IEnumerable<clsAccessRight2>> _copyOfCurrentAccessRights;

        public GroupAccessService(GroupsInjector groupsInjector, IConsoleUserSearch consoleUserSearch, ISisConfigurationPersister sisConfigurationPersister, Func<IEnumerable<clsAccessRight2>> getCurrentAccessRights)
        {
            _groupsInjector = groupsInjector;
            _consoleUserSearch = consoleUserSearch;
            _sisConfigurationPersister = sisConfigurationPersister;
            _copyOfCurrentAccessRights = getCurrentAccessRights;
        }
        
        /// <summary>
        /// Returns one updated right for each mapped user who already has a right; users with no
        /// right are logged and left out. Each map value is the list of group names to add for that
        /// user.
        /// </summary>
        public IEnumerable<clsAccessRight2> CreateModifiedAccessRights(
            Dictionary<string, List<string>> usersToGroupsMap, 
            List<clsAccessRight2> existingAccessRights)
        {
            // Works on a copy of the dictionary so the admin entries added later do not appear in
            // the caller's map; the group lists themselves are shared, not copied.
            usersToGroupsMap = ModifyUsersInMapping(usersToGroupsMap);
           
            var accessRights = new List<clsAccessRight2>();
            foreach (var user in usersToGroupsMap)
            {
                var updatedUserAccessRight = GetUpdatedUserAccessRight(user.Key, user.Value, existingAccessRights);
                if (updatedUserAccessRight != null)
                {
                    accessRights.Add(updatedUserAccessRight);
                }
            }

            return accessRights;
        }

        /// <summary>
        /// Reconciles one group: users dropped from it lose access and current users gain it.
        /// savedGroupName is the name stale rights are stripped of, while group.Name is what
        /// current users are granted.
        /// </summary>
        public IEnumerable<clsAccessRight2> UpdateAccessRightsForGroup(Group group, string savedGroupName, List<clsAccessRight2> existingAccessRights)
        {
            // Each configured admin is mapped to a matching member name where one exists, so
            // Distinct removes the duplicate; e.g. members ["u1"], where u1 resolves to admin
            // "a1", stays ["u1"] rather than ["u1","a1"]. A null AdminUsers counts as no admins.
            var adminUsers = (_sisConfigurationPersister.RetrieveConfiguration().AdminUsers ?? new List<string>())
                .Select(admin => GetAdminUsernameToAddToGroupMapping(group.UsersWithAccess, admin))
                .ToList();
            // Replaces UsersWithAccess on the caller's Group object, so the caller sees the added
            // admins.
            group.UsersWithAccess = group.UsersWithAccess.Concat(adminUsers).Distinct();

            // Stale users are handled before current users, and the two results are concatenated
            // without merging.
            var updatedAccessRightsForStaleUsers = UpdatedAccessRightsForStaleUsers(group, savedGroupName, existingAccessRights);

            var updatedAccessRightsForUsersInGroup = UpdatedAccessRightsForUsersInGroup(group, existingAccessRights);

            return updatedAccessRightsForStaleUsers.Concat(updatedAccessRightsForUsersInGroup);
        }


        public void AddAccessRightsWithInjector(List<clsAccessRight2> rights)
        {
            _groupsInjector.AddAccessRights(rights);
        }
        
        /// <summary>
        /// Revokes, for one entity, its access to Google-origin groups whose GUIDs are absent from
        /// googleIdsWithAccess, then deletes any of those groups that no remaining right refers to.
        /// Returns an empty list when the entity has no right anywhere; otherwise returns a
        /// one-item list holding its edited right.
        /// </summary>
        public List<clsAccessRight2> UpdateStaleGoogleGroups(string entityName, IEnumerable<string> googleIdsWithAccess, IClsGroups existingGroups, List<clsAccessRight2> existingAccessRights)
        {
            var usersGroupsAccess = GetAccessRightForEntity(entityName, existingAccessRights);
            if (usersGroupsAccess == null)
            {
                return new List<clsAccessRight2>();
            }
            
            var groupIdsAndNamesToRemove = GetGroupIdsAndNamesToRemove(googleIdsWithAccess, existingGroups, usersGroupsAccess);
            var groupGuidsToRevokeAccessFor = groupIdsAndNamesToRemove.Select(g => g.Item1);
            var groupNamesToRevokeAccessFor = groupIdsAndNamesToRemove.Select(g => g.Item2).ToList();
            // The entity's right is edited before the orphan check below, so when that object is
            // in existingAccessRights, its revoked groups no longer count as used by it.
            var updatedAccessRights = UpdateStaleAccessRights(usersGroupsAccess, groupNamesToRevokeAccessFor);
            RemoveGroupsWithNoAccess(groupGuidsToRevokeAccessFor, groupNamesToRevokeAccessFor, existingAccessRights);
            
            return updatedAccessRights;
        }
        
        /// <summary>
        /// Both membership methods address the group by its saved name and forward directly to the
        /// injector.
        /// </summary>
        public void AddNewGroupMembersToGroup(string savedGroupName, IEnumerable<clsGroup.clsGroupMember> newMembers)
        {
            _groupsInjector.AddGroupMembers(savedGroupName, newMembers);
        }

        public void RemoveStaleGroupMembersFromGroup(string savedGroupName, IEnumerable<clsGroup.clsGroupMember> groupMembersToRemove)
        {
            _groupsInjector.RemoveGroupMembers(savedGroupName, groupMembersToRemove);
        }
        
        private Dictionary<string, List<string>> ModifyUsersInMapping(Dictionary<string, List<string>> usersToGroupsMap)
        {
            usersToGroupsMap = CorrectUsernamesWithDomains(usersToGroupsMap);
            usersToGroupsMap = AddConfiguredAdminUsersToGroup(usersToGroupsMap);
            return usersToGroupsMap;
        }

        /// <summary>
        /// Builds a new dictionary with the same keys and the same list instances; no key is
        /// altered.
        /// </summary>
        private static Dictionary<string, List<string>> CorrectUsernamesWithDomains(Dictionary<string, List<string>> usersToGroupsMap)
        {
            var newMap = new Dictionary<string, List<string>>();
            foreach (var kvp in usersToGroupsMap)
            {
                newMap.Add(kvp.Key, kvp.Value);    
            }

            return newMap;
        }

        /// <summary>
        /// Leaves the map unchanged when the configuration or its AdminUsers list is null.
        /// </summary>
        private Dictionary<string, List<string>> AddConfiguredAdminUsersToGroup(Dictionary<string, List<string>> usersToGroupsMap)
        {
            var configuredAdmins = (_sisConfigurationPersister.RetrieveConfiguration()?.AdminUsers);
            if (configuredAdmins == null)
            {
                return usersToGroupsMap;
            }

            AddAdminsToMap(usersToGroupsMap, configuredAdmins);
            
            return usersToGroupsMap;
        }

        private void AddAdminsToMap(Dictionary<string, List<string>> usersToGroupsMap, IEnumerable<string> admins)
        {
            // Group names are gathered once, before any admin is added, and every admin receives
            // this same list instance, so a change to one admin's list shows in all of them.
            var allGroupNames = usersToGroupsMap.Values.SelectMany(g => g).Distinct().ToList();
            foreach (var admin in admins)
            {
                AddAdminToMap(usersToGroupsMap, admin, allGroupNames);
            }
        }

        private void AddAdminToMap(Dictionary<string, List<string>> usersToGroupsMap, string admin, List<string> allGroupNames)
        {
            var adminUsernameToAddToGroupMapping = GetAdminUsernameToAddToGroupMapping(usersToGroupsMap.Keys, admin);

            // The assignment overwrites any list the key already had, so an admin who was also a
            // mapped user ends up with every group in the map.
            usersToGroupsMap[adminUsernameToAddToGroupMapping] = allGroupNames;
        }

        /// <summary>
        /// Returns the first user whose console username equals admin exactly (case-sensitive), or
        /// admin itself when none does. This stops an admin from being added a second time under a
        /// different spelling.
        /// </summary>
        private string GetAdminUsernameToAddToGroupMapping(IEnumerable<string> users, string admin)
        {
            foreach (var user in users)
            {
                if (_consoleUserSearch.FindConsoleUsername(user) == admin)
                {
                    return user;
                }
            }

            return admin;
        }
        
        private IEnumerable<clsAccessRight2> UpdatedAccessRightsForUsersInGroup(Group group, List<clsAccessRight2> existingAccessRights)
        {
            return group.UsersWithAccess
                .Select(user => GetUpdatedUserAccessRight(user, new List<string>{group.Name}, existingAccessRights))
                .Where(right => right != null)
                .ToList();
        }

        private IEnumerable<clsAccessRight2> UpdatedAccessRightsForStaleUsers(Group group, string savedGroupName, List<clsAccessRight2> existingAccessRights)
        {
            // Members are resolved to console usernames so they can be compared with EntityName,
            // case-insensitively.
            var updatedUsers = group.UsersWithAccess.Select(u => _consoleUserSearch.FindConsoleUsername(u)).ToList();
            var existingUsersAccessRights = GetAccessRightsRelatedToGroup(savedGroupName, existingAccessRights);
            var accessRights = new List<clsAccessRight2>();
            
            foreach (var accessRight in existingUsersAccessRights)
            {
                // A right linked to the saved group whose entity is no longer a member loses that
                // group in place and is returned so it can be saved.
                if (!updatedUsers.Contains(accessRight.EntityName, StringComparer.CurrentCultureIgnoreCase))
                {
                    accessRight.RemoveGroupAccess(savedGroupName);
                    accessRights.Add(accessRight);
                }
            }

            return accessRights;
        }
 
        /// <summary>
        /// Adds groupNames to the user's right and merges in their default policies. Returns null
        /// when no right exists, logging one line per group. The right object is edited in place
        /// and then returned.
        /// </summary>
        private clsAccessRight2 GetUpdatedUserAccessRight(string username, IReadOnlyCollection<string> groupNames, List<clsAccessRight2> existingAccessRights)
        {
            var rights = GetCurrentUsersAccessRight(username, existingAccessRights);
            if (rights == null)
            {
                foreach (var groupName in groupNames)
                {
                    Log.Info($"The user: {username} was not found in the console access rights, so has not been granted access to {groupName}");
                }

                return null;
            }

            // Except skips groups the user already has and also drops duplicates within
            // groupNames; e.g. existing [G1] with groupNames [G1,G2,G2] adds only G2.
            var groupsToAssignRightsTo = groupNames.Except(rights.GroupsConsoleCanAccess.Select(g => g.GroupName));
            // This is deferred: GetExtendedGroupAccessRightsForUser runs, and reads the
            // configuration, once per added group when AddRange enumerates the sequence.
            var groupAccessForUser = groupsToAssignRightsTo.Select(g => new clsGroupsAccess
            {
                GroupName = g,
                AccessType = AccessType.assigned,
                ExtendedAccessRights = GetExtendedGroupAccessRightsForUser(username)
            });
            
            rights.GroupsConsoleCanAccess.AddRange(groupAccessForUser);
            // Policies are rebuilt from all of groupNames, not only the newly added groups, and
            // existing entries are kept first.
            rights.PoliciesConsoleCanAccess = CreateCombinedPolicyAccessList(groupNames, rights).ToList();

            return rights;
        }

        private clsAccessRight2 GetCurrentUsersAccessRight(string username, List<clsAccessRight2> existingAccessRights)
        {
            var userToFind = _consoleUserSearch.FindConsoleUsername(username);
            return GetAccessRightForEntity(userToFind, existingAccessRights);
        }

        private static IEnumerable<clsPolicyAccess> CreateCombinedPolicyAccessList(IEnumerable<string> groupNames, clsAccessRight2 rights)
        {
            var updatedPolicyAccess = new List<clsPolicyAccess>();
            foreach (var groupName in groupNames)
            {
                updatedPolicyAccess.AddRange(
                    ModelConverters.ClsGroupsBuilder.BuildDefaultGroupPolicies(groupName).Select(ClsPolicyAccessFromPolicy).ToList());
            }
            // Existing entries come first so they win de-duplication; a policy name already
            // present keeps its current AccessType instead of the default assigned one.
            var distinctEntries = RemoveDuplicatePolicyAccessEntries(rights.PoliciesConsoleCanAccess.ToList().Concat(updatedPolicyAccess));
            return distinctEntries;
        }

        private static IEnumerable<clsPolicyAccess> RemoveDuplicatePolicyAccessEntries(IEnumerable<clsPolicyAccess> updatedPolicyAccess)
        {
            // Groups by exact PolicyName and keeps the first entry of each group, in original
            // order.
            return updatedPolicyAccess.GroupBy(ga => ga.PolicyName).Select(ga => ga.First());
        }

        private static clsPolicyAccess ClsPolicyAccessFromPolicy(clsGroupPolicy gp)
        {
            return new clsPolicyAccess
            {
                AccessType = AccessType.assigned,
                PolicyName = gp.PolicyName
            };
        }

        /// <summary>
        /// Admins, matched through console usernames, get the wrangler's default extended rights.
        /// Other users get the configured default, or that same wrangler default when none is
        /// configured.
        /// </summary>
        private clsExtendedGroupAccessRights GetExtendedGroupAccessRightsForUser(string username)
        {
            var config = _sisConfigurationPersister.RetrieveConfiguration();
            return (config.AdminUsers ?? new List<string>()).Contains(_consoleUserSearch.FindConsoleUsername(username))
                ? CleverDataWrangler.DefaultExtenedGroupAccessRights()
                : config?.DefaultExtendedGroupAccessRights ?? CleverDataWrangler.DefaultExtenedGroupAccessRights();
        }

        private static List<Tuple<string, string>> GetGroupIdsAndNamesToRemove(IEnumerable<string> googleIdsWithAccess, IClsGroups existingGroups, clsAccessRight2 usersGroupsAccess)
        {
            // Names are resolved to groups through their GUID. A name that resolves to no group
            // yields null and is dropped by the null-conditional origin check, as are non-Google
            // groups.
            var listOfGroupsUserHasAccessTo = usersGroupsAccess.GroupsConsoleCanAccess
                .Select(g => g.GroupName)
                .Select(g => existingGroups.GroupFromGuid(existingGroups.GroupGuidFromName(g)))
                .Where(g => g?.GroupNameAndType.GroupOrigin == Definitions.GroupOrigin.Google);
            // Each tuple holds the group GUID as Item1 and the group name as Item2.
            var groupGuidsToRevokeAccessFor = GetGroupGuidsToRevokeAccessFor(googleIdsWithAccess, listOfGroupsUserHasAccessTo);

            return groupGuidsToRevokeAccessFor?.ToList();
        }

        private void RemoveGroupsWithNoAccess(IEnumerable<string> staleIds, IEnumerable<string> staleGroupNames, List<clsAccessRight2> existingAccessRights)
        {
            var guidsOfGroups = GetGuidsOfGroupsWithNoUserAccessRights(staleIds.ToList(), staleGroupNames.ToList(), existingAccessRights);

            if (!guidsOfGroups.Any())
            {
                return;
            }

            Log.Info("Removing groups from google sync because there are no users associated with them");
            _groupsInjector.RemoveGroups(guidsOfGroups);
        }

        private List<string> GetGuidsOfGroupsWithNoUserAccessRights(IReadOnlyCollection<string> staleIds, IReadOnlyCollection<string> staleGroupNames, List<clsAccessRight2> existingAccessRights)
        {
            var guidsToRemove = new List<string>();
            // staleIds and staleGroupNames are parallel: index i of each describes the same group,
            // which is how the GUID for a name is found.
            for (var i = 0; i < staleGroupNames.Count(); i++)
            {
                var groupName = staleGroupNames.ElementAt(i);
                
                var accessRights = GetAccessRightsRelatedToGroup(groupName, existingAccessRights);

                // A group is queued for deletion only when neither the caller's list nor the
                // fallback set has a right that still refers to it.
                if (accessRights?.Count() == 0 )
                {
                    Log.Info("No users found for " + groupName + " with id " + staleIds.ElementAt(i) + ". Adding to list of IDs to delete");
                    guidsToRemove.Add(staleIds.ElementAt(i));
                }
            }

            return guidsToRemove;
        }

        /// <summary>
        /// Removes the revoked group names from the right in place and wraps the right in a
        /// one-item list.
        /// </summary>
        private List<clsAccessRight2> UpdateStaleAccessRights(clsAccessRight2 usersGroupsAccess, IEnumerable<string> groupsToBeRemoved)
        {
            if (usersGroupsAccess == null)
            {
                return new List<clsAccessRight2>();
            }

            usersGroupsAccess.GroupsConsoleCanAccess.RemoveAll(g => groupsToBeRemoved.Contains(g.GroupName));
            return new List<clsAccessRight2> { usersGroupsAccess };

        }

        private static IEnumerable<Tuple<string, string>> GetGroupGuidsToRevokeAccessFor(IEnumerable<string> googleIdsWithAccess, IEnumerable<clsGroup> existingGoogleGroups)
        {
            // Keeps only Google groups whose GUID is no longer in googleIdsWithAccess.
            return existingGoogleGroups
                .Where(g => !googleIdsWithAccess.Contains(g.GroupNameAndType.GroupGUID))
                .Select(g => new Tuple<string, string>(g.GroupNameAndType.GroupGUID, g.GroupNameAndType.GroupName));
        }

        /// <summary>
        /// Matches EntityName case-insensitively under the current culture. The caller's list is
        /// searched first, and the delegate is called only on a miss.
        /// </summary>
        private clsAccessRight2 GetAccessRightForEntity(string entityName, List<clsAccessRight2> existingAccessRights)
        {
            var existingAccessRightForEntity = existingAccessRights.FirstOrDefault(a =>
                a.EntityName.Equals(entityName, StringComparison.CurrentCultureIgnoreCase));
            return existingAccessRightForEntity ?? _copyOfCurrentAccessRights().FirstOrDefault(a => a.EntityName.Equals(entityName, StringComparison.CurrentCultureIgnoreCase));
        }

        /// <summary>
        /// Group names are compared exactly here, unlike entity names. The fallback set is used
        /// only when the caller's list has no right for the group, so the two sources are never
        /// combined.
        /// </summary>
        private IEnumerable<clsAccessRight2> GetAccessRightsRelatedToGroup(string groupName, List<clsAccessRight2> existingAccessRights)
        {
            var relevantExistingAccessRights = existingAccessRights.Where(a =>
                a.GroupsConsoleCanAccess.Any(g => g.GroupName == groupName));
            return relevantExistingAccessRights.Any()
                ? relevantExistingAccessRights
                : _copyOfCurrentAccessRights().Where(a =>
                    a.GroupsConsoleCanAccess.Any(g => g.GroupName == groupName));
        }
    }
}
