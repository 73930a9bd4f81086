/*
 * Creates the groups in a client request, skipping any group whose ID is repeated within the
 * request or already belongs to a server group. CreateGroups filters the input and has the naming
 * service rename clashing names in place. It then builds server group objects, hands them to the
 * injector, and asks the access service to derive rights from each group's UsersWithAccess. The
 * rights are returned, not applied, so the caller decides when to commit them, and the response
 * lists the IDs that filtering dropped.
 */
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
    public class GroupCreationService : IGroupCreationService
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly IClsGroups _groups;
        private readonly GroupsInjector _groupsInjector;
        private readonly IGroupAccessService _groupAccessService;
        private readonly IGroupNamingService _namingService;
        private readonly ClsGroupsBuilder _clsGroupsBuilder;

        public GroupCreationService(
            IClsGroups groups,
            ClsGroupsBuilder groupsBuilder,
            GroupsInjector groupsInjector,
            IGroupAccessService groupAccessService,
            IGroupNamingService namingService)
        {
            _groups = groups;
            _groupsInjector = groupsInjector;
            _groupAccessService = groupAccessService;
            _namingService = namingService;
            _clsGroupsBuilder = groupsBuilder;
        }
        public GroupCreationServiceResponseObject CreateGroups(List<Group> groups,
            List<clsAccessRight2> existingAccessRights)
        {
            // Renaming below acts only on this filtered list, so dropped groups keep their
            // original names.
            var uniqueGroups = FilterOutGroupsThatAlreadyExist(groups);

            _namingService.EnsureGroupsHaveUniqueNames(uniqueGroups);

            // Object initializer members run in written order, so groups are injected and rights
            // built before the response is assembled.
            return new GroupCreationServiceResponseObject()
            {
                Rights = CreateFilteredGroups(uniqueGroups, existingAccessRights),
                Response = BuildResponse(groups, uniqueGroups)
            };
        }

        /// <summary>
        /// Groups by Id and keeps a group only when its Id appears exactly once in the request and
        /// matches no server GUID. E.g. request Ids [a, a, b] with b already on the server gives an
        /// empty list: both a entries are dropped, not only the second.
        /// </summary>
        private List<Group> FilterOutGroupsThatAlreadyExist(IEnumerable<Group> groups)
        {
            return groups.GroupBy(c => c.Id,
                c => c)
                    .Where(g => g.Count() == 1 && !ImportWouldCreateDuplicateGroupIds(g.Key))
                    .Select(grp => grp.First())
                    .ToList();
        }

        private List<clsAccessRight2> CreateFilteredGroups(IReadOnlyCollection<Group> groups,
            List<clsAccessRight2> existingAccessRights)
        {
            // With nothing left after filtering, neither the injector nor the access service is
            // called.
            if (!groups.Any())
            {
                return new List<clsAccessRight2>();
            }

            // Every Group is converted before any injection, so the injector receives the whole
            // batch in a single call.
            var newGroups = groups.Select(_clsGroupsBuilder.BuildclsGroup).ToList();

            Log.InfoFormat("Adding {0} groups via web request", newGroups.Count);
            _groupsInjector.AddGroups(newGroups);

            // The user-to-group map uses the names as possibly renamed by the naming service, so
            // the rights refer to the names the groups are stored under.
            var newAccessRightsForNewGroups = _groupAccessService.CreateModifiedAccessRights(UserToGroupsMapping(groups), existingAccessRights).ToList();

            Log.InfoFormat("Granting {0} users access to newly created groups", newAccessRightsForNewGroups.Count());

            return newAccessRightsForNewGroups;
        }

        private ApiResponse BuildResponse(List<Group> originalGroups, List<Group> createdGroups)
        {
            var message = "Success";
            var messageTranslationId = "response.success";
            var droppedGroupsId = CheckForRemovedGroupIDs(originalGroups, createdGroups);
            // Any dropped Id turns the message into a warning, but the response is still built
            // with Successful and carries the dropped Ids.
            if (droppedGroupsId.Count > 0)
            {
                message = "Some groups were not created as their IDs matched those of groups on the server.";
                messageTranslationId = "Some groups were not created as their IDs matched those of groups on the server";
            }

            return ApiResponse.Successful(droppedGroupsId, message, messageTranslationId);
        }

        /// <summary>
        /// Compares the incoming Id with every server group's GUID using exact, case-sensitive
        /// string equality.
        /// </summary>
        private bool ImportWouldCreateDuplicateGroupIds(string groupID)
        {
            return _groups.CopyOfGroupList.Any(g => g.GroupNameAndType.GroupGUID == groupID);
        }

        /// <summary>
        /// Inverts membership: for G1 {u1, u2} and G2 {u1} the result is u1 → [G1, G2] and u2 →
        /// [G1]. A user listed twice in one group gets that group's name twice.
        /// </summary>
        private static Dictionary<string, List<string>> UserToGroupsMapping(IEnumerable<Group> groups)
        {
            var groupForUsers = new Dictionary<string, List<string>>();
            foreach (var group in groups)
            {
                foreach (var user in group.UsersWithAccess)
                {
                    if (!groupForUsers.ContainsKey(user))
                    {
                        groupForUsers.Add(user, new List<string>());
                    }
                    groupForUsers[user].Add(group.Name);
                }
            }

            return groupForUsers;
        }

        private List<string> CheckForRemovedGroupIDs(List<Group> groups, List<Group> filteredGroups)
        {
            // Equal counts mean nothing was filtered out, so the set difference is skipped and the
            // list is empty.
            if (filteredGroups.Count == groups.Count)
            {
                return new List<string>();
            }

            return RetrieveRemovedGroupIDs(groups, filteredGroups).ToList();
        }

        /// <summary>
        /// Returns the Id of each requested group absent from the filtered list, which includes
        /// groups dropped for sharing an Id within the request.
        /// </summary>
        private IEnumerable<string> RetrieveRemovedGroupIDs(IEnumerable<Group> groups, IEnumerable<Group> uniqueGroups)
        {
            return groups
                .Except(uniqueGroups)
                .Select(grp => grp.Id);
        }
    }
}
