/*
 * Serves group queries for the connection service. Each method tagged ConnectionServiceGet takes
 * the caller's RequestContext and narrows the shared group list to what that user may see through
 * GetAccessibleGroups. It then maps the chosen clsGroup objects to GroupData, GroupIdentity or
 * client data and wraps the result in an ApiResponse. GetAccessibleGroups is the common filter: it
 * matches groups against the user's console access rights, hides built-in groups according to the
 * settings, and may put personal groups first. Paging methods take a GUID or client ID marking the
 * last item already sent and return the items that follow it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using ApplicationDataDLL;
using ConnectionServiceClient;
using log4net;
using Server.Services;

namespace Server.Controllers
{
    public class GroupDataController
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private readonly clsGroups _groups;
        private readonly clsConsoleAccessRights _accessRights;
        private readonly clsTaltetraSettings _taltetraSettings;
        private readonly IClientsInGroupsProvider _clientsInGroupProvider;
        private readonly IAccessRightsService _accessRightsService;

        public GroupDataController(clsGroups groups, clsTaltetraSettings taltetraSettings, IClientsInGroupsProvider clientsInGroupProvider, IAccessRightsService accessRightsService)
        {
            _groups = groups;
            _accessRights = taltetraSettings.ConsoleAccessRights;
            _taltetraSettings = taltetraSettings;
            _clientsInGroupProvider = clientsInGroupProvider;
            _accessRightsService = accessRightsService;
        }

        [ConnectionServiceGet("GroupDetails")]
        public ApiResponse GetGroupDetails(RequestContext context, string groupGuid)
        {
            return RetrieveGroupDetails(context, groupGuid);
        }

        [ConnectionServiceGet("FullGroupDetails")]
        public ApiResponse GetFullGroupDetails(RequestContext context, string groupGuid)
        {
            return RetrieveGroupDetails(context, groupGuid, AddAdditionalInfoToGroupData);
        }

        /// <summary>
        /// Shared by both detail endpoints. The group is looked up by GUID among the user's
        /// accessible groups only, so an existing group the user cannot see fails the same way as
        /// an unknown one. The optional callback runs after the base fields are filled, which lets
        /// the full variant add members and access rights to the same object.
        /// </summary>
        private ApiResponse RetrieveGroupDetails(RequestContext context, string groupGuid, Action<GroupData, clsGroup> processGroupData = null)
        {
            var group = GetAccessibleGroups(context.User)?.FirstOrDefault(g => g.GroupNameAndType.GroupGUID == groupGuid);

            if (group == null)
            {
                return ApiResponse.Failure("Unable to get group", "teacher-api.errors.common.unable-to-get-group");
            }

            var groupData = CreateGroupData(group);

            processGroupData?.Invoke(groupData, group);

            return ApiResponse.Successful(groupData);
        }

        private void AddAdditionalInfoToGroupData(GroupData groupData, clsGroup @group)
        {
            AddMembersToGroupData(groupData, @group);
            AddAccessRightsToGroupData(groupData, @group);
        }

        [ConnectionServiceGet("AvailableGroupsCount")]
        public ApiResponse GetAvailableGroupsCount(RequestContext context)
        {
            Log.InfoFormat("GetAvailableGroupsCount: {0}", context.User);

            // SkipWhile removes only the leading run of $-wrapped names, so the count depends on
            // personal groups coming first, as GetAccessibleGroups arranges when it adds them; a
            // $-named group that appears after a normal one is still counted.
            return ApiResponse.Successful(GetAccessibleGroups(context.User).SkipWhile(IsPersonalGroup).Count());
        }

        [ConnectionServiceGet("AvailableGroups")]
        public ApiResponse GetAvailableGroups(RequestContext context, string initialGuid, int count)
        {
            Log.InfoFormat("GetAvailableGroups: InitialGuid: {0}, Count: {1}", initialGuid, count);

            return
                ApiResponse.Successful(AccessibleGroups(context, initialGuid).Take(count).Select(CreateGroupData).ToList());
        }

        [ConnectionServiceGet("groups/identities")]
        public ApiResponse AccessibleGroupIdentities(RequestContext context)
        {
            // Not paged: every accessible group after the leading personal ones is returned.
            return ApiResponse.Successful(AccessibleGroups(context).Select(CreateGroupIdentity));
        }

        [ConnectionServiceGet("AvailableGroupsWithMemberCount")]
        public ApiResponse AvailableGroupsWithMemberCount(RequestContext context, string initialGuid, int count)
        {
            Log.InfoFormat("AvailableGroupsWithClients: InitialGuid: {0}, Count: {1}", initialGuid, count);

            return
                ApiResponse.Successful(
                    AccessibleGroups(context, initialGuid).Take(count).Select(GroupToGroupDataWithMemberCount).ToList());
        }

        /// <summary>
        /// Only clients whose status is not UnableToLog are counted, so MemberCount can be lower
        /// than the value GroupMemberCount returns for the same group.
        /// </summary>
        private GroupData GroupToGroupDataWithMemberCount(clsGroup group)
        {
            var clientCount =
                _clientsInGroupProvider.GroupClients(@group).Count(client => client.Status != StatusType.UnableToLog);

            return new GroupData
            {
                Name = @group.Name,
                Id = @group.GroupNameAndType.GroupGUID,
                Type = ParseGroupTypes(@group.GroupNameAndType.GroupType),
                Origin = @group.GroupNameAndType.GroupOrigin.ToString(),
                MemberCount = clientCount
            };
        }

    [ConnectionServiceGet("AvailableGroupsWithManageablePolicies")]
    public ApiResponse GetAvailableGroupsWithManageablePolicies(RequestContext context, string initialGuid, int count)
    {
        Log.InfoFormat("GetAvailableGroupsWithManageablePolicies: InitialGuid: {0}, Count: {1}", initialGuid, count);
        // Pin groups are excluded before the service keeps only the groups whose policies this
        // user can manage; paging then runs over that reduced sequence.
        var allGroups = AllAvailableGroupsForAdminUsers(context.User);
        var manageableGroups = _accessRightsService.GetManageableGroups(context.User, allGroups);

        return
            ApiResponse.Successful(
                ChunkGroups(
                    manageableGroups,
                    initialGuid,
                    count));

    }

        /// <summary>
        /// Unlike CreateGroupData, this variant strips the $ wrapping from personal group names,
        /// reports their type as Personal Group and sets no Origin.
        /// </summary>
        private GroupData ToGroupData(clsGroup group)
        {
            return new GroupData
                {
                    Name = SanitisePersonalGroupName(@group),
                    Id = @group.GroupNameAndType.GroupGUID,
                    Type = ParseGroupTypes(@group)
                };
        }

        [ConnectionServiceGet("AllGroupsForAdminUser")]
        public ApiResponse GetAllGroupsForAdminUser(RequestContext context, string initialGuid, int count)
        {
            Log.InfoFormat("GetAllGroupsForAdminUser: Context: {0}, InitialGuid: {1}, Count: {2}", context, initialGuid, count);

            // Materialised to a list so the emptiness check and the chunking do not each re-run
            // the access filter.
            var groups = AllAvailableGroupsForAdminUsers(context.User).ToList();

            if (!groups.Any())
            {
                return ApiResponse.Failure("The current logged on user does not have access to any groups " +
                                           "on this server", "ed-pro.errors.group-data.no-access");
            }

            return ApiResponse.Successful(ChunkGroups(groups, initialGuid, count));
        }

        private IEnumerable<GroupData> ChunkGroups(IEnumerable<clsGroup> allGroups, string initialGuid, int count)
        {
            return
                allGroups
                    .GetAChunk(initialGuid, count)
                    .Select(ToGroupData)
                    .ToList();
        }

        [ConnectionServiceGet("GroupMemberCountFromGuid")]
        public ApiResponse GetGroupMemberCountFromGuid(RequestContext context, string groupGuid)
        {
            Log.InfoFormat("GroupMemberCount: Context: {0}, Group: {1}", context, groupGuid);

            // The lookup is limited to the user's accessible groups, and the count includes
            // clients of every status, unlike AvailableGroupsWithMemberCount.
            var group = FindGroupForUserByGroupGuid(groupGuid, context.User);

            if (group == null)
            {
                return ApiResponse.Failure("Group not found", "ed-pro.errors.common.group-not-found");
            }

            return ApiResponse.Successful(_clientsInGroupProvider.GroupClients(@group).ToList().Count);
        }

        [ConnectionServiceGet("GroupMemberCount")]
        public ApiResponse GetGroupMemberCount(RequestContext context, string groupname)
        {
            Log.InfoFormat("GroupMemberCount: Context: {0}, Group: {1}", context, groupname);

            // Matches on the GroupName from GroupNameAndType; if names repeat, the first
            // accessible match wins.
            var group = FindGroupForUser(groupname, context.User);

            if (group == null)
            {
                return ApiResponse.Failure("Group not found", "ed-pro.errors.common.group-not-found");
            }

            return ApiResponse.Successful(_clientsInGroupProvider.GroupClients(@group).ToList().Count);
        }

        [ConnectionServiceGet("GroupMembers")]
        public ApiResponse GetGroupMembers(RequestContext context, string groupname, int startId, int count)
        {
            Log.InfoFormat("GroupMembersByGroupName: Context:{0} Group: {1}, startId: {2}, count: {3}", context, groupname, startId, count );

            var group = FindGroupForUser(groupname, context.User);

            return GetGroupMembers(group, startId, count);
        }

        [ConnectionServiceGet("GroupMembersByGuid")]
        public ApiResponse GetGroupMembersByGuid(RequestContext context, string groupguid, int startId, int count)
        {
            Log.InfoFormat("GroupMembersByGuid: Context:{0} Group: {1}, startId: {2}, count: {3}", context, groupguid, startId, count);

            var group = FindGroupForUserByGroupGuid(groupguid, context.User);

            return GetGroupMembers(group, startId, count);
        }

        [ConnectionServiceGet("DoesGroupExist")]
        public ApiResponse DoesGroupExist(RequestContext requestContext, string groupGuid)
        {
            // Only membership in the console access rights is checked here; the GUID is then
            // searched in the full group list, not in the user's accessible subset.
            if (!_accessRightsService.UserIsInConsoleAccessRights(requestContext.User))
            {
                return ApiResponse.Failure("Not authorized", "ed-pro.errors.common.not-authorized");
            }

            return ApiResponse.Successful(_groups.CopyOfGroupList.Any(g => g.GroupNameAndType.GroupGUID == groupGuid));
        }

        private ApiResponse GetGroupMembers(clsGroup group, int startId, int count)
        {
            if (group == null)
            {
                return ApiResponse.Failure("Group not found", "ed-pro.errors.common.group-not-found");
            }

            // Example: client IDs 3, 5 and 8 with startId 5 leave 5 and 8 after SkipWhile; the
            // Skip below drops 5, and a count of 10 returns just 8. A startId of 0 starts from the
            // lowest ID.
            var clients =
                _clientsInGroupProvider.GroupClients(@group)
                    .OrderBy(c => c.ID)
                    .SkipWhile(c => c.ID < startId);

            // A positive startId drops the first remaining client, which is the client with that
            // ID when one exists.
            if (startId > 0)
            {
                clients = clients.Skip(1);
            }

            clients = clients.Take(count);

            // The projection is lazy and runs whenever clientDatas is enumerated.
            var clientDatas = clients.Select(c => c.ToClientData());

            return ApiResponse.Successful(clientDatas);
        }

        private IEnumerable<clsGroup> AllAvailableGroupsForAdminUsers(string user)
        {
            // Pin groups are never offered to the admin listings.
            return GetAccessibleGroups(user).Where(g => !g.IsPinGroup);
        }

        private IEnumerable<clsGroup> AccessibleGroups(RequestContext context, string initialGuid = null)
        {
            Log.InfoFormat("AccessibleGroups: Context: {0}, Start Pos.: {1}", context,
                string.IsNullOrEmpty(initialGuid) ? "Beginning" : initialGuid);

            // Leading personal groups are dropped first, so initialGuid is searched for among the
            // remaining groups only.
            var groupQuery = GetAccessibleGroups(context.User).SkipWhile(IsPersonalGroup);

            if (!string.IsNullOrEmpty(initialGuid))
            {
                // The GUID marks the last group already sent and is itself excluded: with groups
                // A, B and C and the GUID of B, only C is returned. An unknown GUID consumes the
                // whole sequence and yields nothing.
                groupQuery = groupQuery.SkipWhile(g => g.GroupNameAndType.GroupGUID != initialGuid).Skip(1);
            }

            return groupQuery;
        }

        private GroupData CreateGroupData(clsGroup group)
        {
            return new GroupData
            {
                Name = group.Name,
                Id = group.GroupNameAndType.GroupGUID,
                Type = ParseGroupTypes(group.GroupNameAndType.GroupType),
                Origin = group.GroupNameAndType.GroupOrigin.ToString(),

            };
        }

        private GroupIdentity CreateGroupIdentity(clsGroup group)
        {
            return new GroupIdentity
            {
                Name = group.Name,
                Id = group.GroupNameAndType.GroupGUID,
                Type = ParseGroupTypes(group.GroupNameAndType.GroupType),
                Origin = group.GroupNameAndType.GroupOrigin.ToString(),

            };
        }

        private void AddAccessRightsToGroupData(GroupData groupData, clsGroup group)
        {
            groupData.AccessRights = group.AccessRights(_accessRights);
        }

        private static void AddMembersToGroupData(GroupData groupData, clsGroup group)
        {
            // Members stays a lazy Select over GroupMembers.
            groupData.Members = group.GroupMembers.Select(member => new GroupMember
            {
                Name = member.MemberName,
                FilterType = member.MemberFilterType
            });
        }

        private static bool IsPersonalGroup(clsGroup group)
        {
            // A name-based test, separate from the PersonalGroup flag. Any name that starts and
            // ends with $ matches, such as $lab$, and so does a lone $.
            return group.Name.StartsWith("$") && group.Name.EndsWith("$");
        }

        private string SanitisePersonalGroupName(clsGroup @group)
        {
            if (!@group.PersonalGroup)
            {
                return group.Name;
            }

            // Removes the first and last characters, turning $lab$ into lab; it expects a flagged
            // group's name to carry that wrapping.
            return group.Name.Substring(1, group.Name.Length - 2);
        }

        private clsGroup FindGroupForUser(string groupname, string user)
        {
            return GetAccessibleGroups(user).FirstOrDefault(g => g.GroupNameAndType.GroupName == groupname);
        }

        private clsGroup FindGroupForUserByGroupGuid(string groupGuid, string user)
        {
            return GetAccessibleGroups(user).FirstOrDefault(g => g.GroupNameAndType.GroupGUID == groupGuid);
        }

        private IEnumerable<clsGroup> GetAccessibleGroups(string user)
        {
            // The result is a lazy query, so each enumeration re-runs every filter below over the
            // group list and access-right entries captured here.
            var allGroups = _groups.CopyOfGroupList;
            var groupsUserHasCARFor = _accessRights.GetAccessibleGroupsForEntity(user);

            // A group is visible when any of the user's access-right entries names it; matching is
            // by name, not by GUID.
            var availableGroups = allGroups.Where(g => groupsUserHasCARFor.Any(a => a.GroupName == g.GroupNameAndType.GroupName));

            // The two settings hide built-in groups independently, each by its own GroupType.
            if (!_taltetraSettings.ShowBuiltInUserGroups)
            {
                availableGroups = availableGroups.Where(g => g.GroupNameAndType.GroupType != Definitions.GroupType.Builtin);
            }

            if (!_taltetraSettings.ShowBuiltInComputerGroups)
            {
                availableGroups = availableGroups.Where(g => g.GroupNameAndType.GroupType != Definitions.GroupType.BuiltinAccessedFromComputer);
            }

            var currentUserCAR = _accessRights.GetAccessRightForEntity(user);
            // Only AllGroups access adds every personal group, bypassing the name match and the
            // built-in filters above. The null-conditional treats a user with no entry as not
            // having this access.
            if (currentUserCAR?.AllowedToAccessPersonalGroup == PersonalGroupAccessType.AllGroups)
            {
                var personalGroups = allGroups.Where(group => group.PersonalGroup).ToList();

                // Personal groups go first, and Except removes them from the rest so none appears
                // twice; Except also drops duplicate entries. GetAvailableGroupsCount and
                // AccessibleGroups rely on this order when they skip leading personal names.
                availableGroups = personalGroups.Concat(availableGroups.Except(personalGroups));
            }

            return availableGroups;
        }

        private string ParseGroupTypes(Definitions.GroupType groupType)
        {
            // Example: BuiltinAccessedFromComputer becomes Built-inAccessedFromComputer, and the
            // regex then splits each lowercase-uppercase pair to give Built-in Accessed From
            // Computer.
            var s = groupType.ToString().Replace("Builtin", "Built-in");

            var pl = System.Text.RegularExpressions.Regex.Replace(s, "([a-z])([A-Z])", "$1 $2");

            return pl;
        }

        private string ParseGroupTypes(clsGroup group)
        {
            // Personal groups report Personal Group, which the regex leaves unchanged.
            string groupType = @group.PersonalGroup ? "Personal Group" : @group.GroupNameAndType.GroupType.ToString();

            var s = groupType.ToString().Replace("Builtin", "Built-in");

            var pl = System.Text.RegularExpressions.Regex.Replace(s, "([a-z])([A-Z])", "$1 $2");

            return pl;
        }
    }

    /// <summary>
    /// Pairs one access-right entity with its entry for a given group, or with null when that
    /// entity has no entry for the group.
    /// </summary>
    internal class ProcessedAccessRight
    {
        public clsAccessRight2 AccessRight { get; set; }
        public clsGroupsAccess GroupAccess { get; set; }
    }

    public static class GroupExtensions
    {
        /// <summary>
        /// Returns up to count groups following the one whose GUID equals initialGuid, or from the
        /// start when initialGuid is null or empty. An unmatched GUID yields an empty sequence, and
        /// so does a count of zero or less.
        /// </summary>
        public static IEnumerable<clsGroup> GetAChunk(this IEnumerable<clsGroup> groups, string initialGuid, int count)
        {
            if (!string.IsNullOrEmpty(initialGuid))
            {
                groups = groups.SkipWhile(g => g.GroupNameAndType.GroupGUID != initialGuid).Skip(1);
            }

            return groups.Take(count);
        }

        /// <summary>
        /// Lists which console access-right entities cover this group and with which extended
        /// rights. Each entity's accessible groups are searched for an exact, case-sensitive name
        /// match with group.Name, and entities without a match are dropped. The list is filled
        /// eagerly, but the returned Select is lazy.
        /// </summary>
        public static IEnumerable<GroupAccessRights> AccessRights(this clsGroup group, clsConsoleAccessRights accessRights)
        {
            var processedAccessRights = new List<ProcessedAccessRight>();

            accessRights.ForEach(accessRight =>
            {
                processedAccessRights.Add(new ProcessedAccessRight
                {
                    AccessRight = accessRight,
                    GroupAccess = accessRight.GetListOfAccessibleGroups()
                        .FirstOrDefault(groupsAccess => groupsAccess.GroupName.Equals(group.Name))
                });
            });

            return processedAccessRights
                .Where(r => r.GroupAccess != null)
                .Select(r => new GroupAccessRights
                {
                    Name = r.AccessRight.EntityName,
                    Rights = r.GroupAccess.ExtendedAccessRights
                });
        }
    }
}
