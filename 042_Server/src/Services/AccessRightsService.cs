/*
 * Decides what a console user may see and do by combining the user's access-right record from
 * clsConsoleAccessRights with the group list and the clients each group holds. The two feature
 * checks first ask FeatureAccessControl whether the feature is allowed. They then turn the user's
 * visible groups into GUIDs, expand those into clients through the clients-in-groups provider, and
 * require every requested client to be among them. Group and policy checks work from the group
 * names in the user's record, filtered by the settings that hide built-in groups. A further path
 * reads named fields off the record by reflection to build a JSON map of feature values.
 */
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using ApplicationDataDLL;
using Definitions;
using ApplicationDataDLL.EdPro.Console;
using log4net;
using Newtonsoft.Json.Linq;
using Server.Controllers;
using IClient = Server.IClient;

namespace Server.Services
{
    public class AccessRightsService : IAccessRightsService
    {
        /// <summary>
        /// Logged and returned when any requested client falls outside the clients the user can
        /// see.
        /// </summary>
        private const string NoAccessToClients = "You do not have permission to access all the clients";

        private readonly clsConsoleAccessRights _accessRights;
        private readonly clsGroups _groups;
        private readonly clsTaltetraSettings _taltetraSettings;
        /// <summary>
        /// Built in the constructor from the access rights and settings; CanAccessGroups and
        /// CanAccessGroupsByGuid use it to resolve the caller to a console username before looking
        /// up groups.
        /// </summary>
        private readonly ConsoleUserSearch _consoleUserSearch;
        private readonly IClientsInGroupsProvider _clientsInGroupsProvider;

        public AccessRightsService(clsConsoleAccessRights accessRights, clsGroups groups, clsTaltetraSettings taltetraSettings, IClientsInGroupsProvider clientsInGroupsProvider)
        {
            _accessRights = accessRights;
            _groups = groups;
            _taltetraSettings = taltetraSettings;
            _clientsInGroupsProvider = clientsInGroupsProvider;
            _consoleUserSearch = new ConsoleUserSearch(_accessRights, _taltetraSettings);
        }

        /// <summary>
        /// Only clients whose status is StatusOK count as visible here, so naming any client with
        /// another status fails the check even when its group is visible.
        /// </summary>
        public ConnectionServiceClient.ApiResponse CheckFeatureAccessForActiveClients(FeatureName featureName, ConnectionServiceClient.RequestContext context, ClientDetails[] clients, Definitions.GroupType builtInGroupType)
        {
            return CheckFeatureAccessForClientSelector(featureName, context, clients, builtInGroupType, GetActiveClientDetailsFromGroups);
        }

        /// <summary>
        /// Same check as above, but every client in the visible groups counts regardless of status.
        /// </summary>
        public ConnectionServiceClient.ApiResponse CheckFeatureAccessForAllClients(FeatureName featureName, ConnectionServiceClient.RequestContext context, ClientDetails[] clients, Definitions.GroupType builtInGroupType)
        {
            return CheckFeatureAccessForClientSelector(featureName, context, clients, builtInGroupType, GetAllClientDetailsFromGroups);
        }

        public bool CanAccessClient(ConnectionServiceClient.RequestContext context, ClientDetails client)
        {
            return CanAccessClients(context, new[] { client });
        }

        /// <summary>
        /// Visibility is computed across all statuses and matched with ClientDetails.IdComparer; an
        /// empty clients sequence returns true because All over nothing is true.
        /// </summary>
        public bool CanAccessClients(ConnectionServiceClient.RequestContext context, IEnumerable<ClientDetails> clients)
        {
            var visibleClients = GetFilteredVisibleClients(context, GetAllClientDetailsFromGroups);

            return clients.All(c => visibleClients.Contains(c, ClientDetails.IdComparer));
        }

        /// <summary>
        /// Feature permission is checked before client visibility, so a missing feature right is
        /// reported with its own reason. Both failures are logged. Example: request Ids 3 and 7
        /// against visible Ids 3 and 5 fails on 7. An empty clients array passes once the feature
        /// is allowed.
        /// </summary>
        private ConnectionServiceClient.ApiResponse CheckFeatureAccessForClientSelector(FeatureName featureName, ConnectionServiceClient.RequestContext context, ClientDetails[] clients, Definitions.GroupType builtInGroupType, System.Func<string[], ClientDetails[]> getClientsFromGroups)
        {
            var accessCheckResult = IsFeatureAllowed(context.User, featureName, builtInGroupType);
            if (!accessCheckResult.Success)
            {
                Log.Error(accessCheckResult.Description);
                return accessCheckResult;
            }

            var clientDetails = GetFilteredVisibleClients(context, getClientsFromGroups);

            // Matching compares Id values directly, so differing computer or user names in the
            // request do not matter.
            if (!clients.All(c => clientDetails.Any(cd => cd.Id == c.Id)))
            {
                Log.Error(NoAccessToClients);
                return ConnectionServiceClient.ApiResponse.Failure(NoAccessToClients, "ed-pro.errors.access-rights.no-access-to-clients");
            }

            return ConnectionServiceClient.ApiResponse.Successful();
        }

        public ClientDetails[] GetActiveClientDetailsFromGroups(string[] groups)
        {
            // The status filter runs on IClient before conversion, because ClientDetails carries
            // no status.
            return GetFilteredClientDetailsFromGroups(groups, c => c.Status == StatusType.StatusOK);
        }

        public ClientDetails[] GetAllClientDetailsFromGroups(string[] groups)
        {
            return GetFilteredClientDetailsFromGroups(groups, c => true);
        }

        /// <summary>
        /// Visible groups are the user's record applied to a copy of the whole group list, and
        /// FilterGroups adds personal groups to them; their GUIDs go to the selector. A user with
        /// no record gets no groups and so an empty client array.
        /// </summary>
        private ClientDetails[] GetFilteredVisibleClients(ConnectionServiceClient.RequestContext context, System.Func<string[], ClientDetails[]> getClientsFromGroupsSelector)
        {
            var visibleGroups = GetVisibleGroups(context.User, _groups.CopyOfGroupList);

            var groupsArray = visibleGroups.Select(g => g.GroupNameAndType.GroupGUID).ToArray();
            var clientDetails = getClientsFromGroupsSelector(groupsArray);

            return clientDetails;
        }

        private ClientDetails[] GetFilteredClientDetailsFromGroups(string[] groups, System.Func<IClient, bool> filter)
        {
            return GetClientsInGroups(groups, filter).Select(ClientToClientDetails).ToArray();
        }

        /// <summary>
        /// Distinct drops clients that sit in several groups, using the default equality of
        /// IClient; the result is lazy, so the provider is queried again on each enumeration.
        /// </summary>
        public IEnumerable<IClient> GetClientsInGroups(IEnumerable<string> groups)
        {
            return groups.SelectMany(GetAllClientsInGroup).Distinct();
        }

        private IEnumerable<IClient> GetClientsInGroups(string[] groups, System.Func<IClient, bool> filter)
        {
            return GetClientsInGroups(groups).Where(filter);
        }

        /// <summary>
        /// Goes through GetAccessibleGroups, the groups named in the user's record, rather than the
        /// visibility filter the client checks use.
        /// </summary>
        public IEnumerable<IClient> GetUserAccessibleClients(string user)
        {
            var accessibleGroups = GetAccessibleGroups(user).Select(g => g.GroupNameAndType.GroupGUID);

            return GetClientsInGroups(accessibleGroups);
        }

        /// <summary>
        /// Turns the GUID back into a group object through _groups before asking the provider for
        /// that group's clients.
        /// </summary>
        private IEnumerable<IClient> GetAllClientsInGroup(string group)
        {
            return _clientsInGroupsProvider.GroupClients(_groups.GroupFromGuid(group));
        }

        private static ClientDetails ClientToClientDetails(IClient client)
        {
            return client.ToClientDetails();
        }

        /// <summary>
        /// A null record is passed straight on; FeatureAccessControl turns it into a failure
        /// response.
        /// </summary>
        public ConnectionServiceClient.ApiResponse IsFeatureAllowed(string user, FeatureName feature, Definitions.GroupType builtInGroupType)
        {
            var accessRight = _accessRights.GetAccessRightForEntity(user);
            return FeatureAccessControl.IsAllowedAccess(accessRight, feature, builtInGroupType);
        }

        /// <summary>
        /// True only when every requested name is among the accessible group names. Intersect
        /// removes duplicates, so a name passed twice makes the count fall short: ("A","A") against
        /// accessible {A} gives 1 against 2 and returns false. An empty list returns true.
        /// </summary>
        public bool CanAccessGroups(string accessingUser, params string[] groupNames)
        {
            var foundAccessingUser = _consoleUserSearch.FindConsoleUsername(accessingUser);

            var accessibleGroups = GetAccessibleGroups(foundAccessingUser);
            var groupNamesOfAccessibleGroups = accessibleGroups.Select(g => g.GroupNameAndType.GroupName);

            return groupNamesOfAccessibleGroups.Intersect(groupNames).Count() == groupNames.Length;
        }

        /// <summary>
        /// Same rule as CanAccessGroups, but compares clsGroup.GroupGuid values instead of names.
        /// </summary>
        public bool CanAccessGroupsByGuid(string accessingUser, params string[] groupGuids)
        {
            var foundAccessingUser = _consoleUserSearch.FindConsoleUsername(accessingUser);

            var accessibleGroups = GetAccessibleGroups(foundAccessingUser);
            var guidsOfAccessibleGroups = accessibleGroups.Select(g => g.GroupGuid);

            return guidsOfAccessibleGroups.Intersect(groupGuids).Count() == groupGuids.Length;
        }

        /// <summary>
        /// Unlike CanAccessGroupsByGuid, this does no username lookup, and personal groups count
        /// when the user may access all of them.
        /// </summary>
        public bool CanAccessGroup(string accessingUser, string groupGuid)
        {
            return GetAccessibleGroupsWithPersonalGroups(accessingUser).Any(g => g.GroupNameAndType.GroupGUID == groupGuid);
        }

        /// <summary>
        /// Managed policies held by the entire-network group are open to everyone; any other policy
        /// must match by name an entry in the user's record.
        /// </summary>
        public bool CanAccessPolicy(string accessingUser, clsGroupPolicy policy)
        {
            return IsManagedPolicy(policy) || GetAccessiblePolicies(accessingUser).Any(p => p.PolicyName == policy.PolicyName);
        }

        /// <summary>
        /// A personal group is manageable outright when the user may access all personal groups.
        /// Otherwise the group must be among the user's accessible groups, and its name goes to
        /// AllowedToManageGroupPolicies; null is passed when it is not found.
        /// </summary>
        public bool CanManagePoliciesForGroup(string accessingUser, string groupGuid)
        {
            var accessRight = _accessRights.GetAccessRightForEntity(accessingUser);
            if (GroupIsManageablePersonalGroup(groupGuid, accessRight)) return true;

            var accessibleGroup = FindAccessibleGroup(accessingUser, groupGuid);

            return accessRight.AllowedToManageGroupPolicies(accessibleGroup?.Name);
        }

        /// <summary>
        /// Personal groups are kept whatever the record's manageability filter says; see
        /// FilterGroups.
        /// </summary>
        public IEnumerable<clsGroup> GetManageableGroups(string accessingUser, IEnumerable<clsGroup> groups)
        {
            var accessRight = _accessRights.GetAccessRightForEntity(accessingUser);

            return FilterGroups(groups, accessRight.FilterOutGroupsThatAreNotManageable);
        }

        public IEnumerable<clsGroup> GetVisibleGroups(string accessingUser, IEnumerable<clsGroup> groups)
        {
            var accessRight = _accessRights.GetAccessRightForEntity(accessingUser);
            // A user with no record sees nothing, not even personal groups.
            if (accessRight == null) return new clsGroup[0];

            return FilterGroups(groups, accessRight.FilterOutGroupsThatAreNotVisable);
        }

        /// <summary>
        /// The source is put into a list once, so filterFunc receives a List and the personal-group
        /// query does not enumerate the caller's sequence again. Personal groups come first,
        /// followed by whatever filterFunc returns, unchanged.
        /// </summary>
        public IEnumerable<clsGroup> FilterGroups(IEnumerable<clsGroup> groups, System.Func<List<clsGroup>, IEnumerable<clsGroup>> filterFunc)
        {
            var groupsList = groups.ToList();

            var personalGroups = groupsList.Where(g => g.PersonalGroup);
            var filteredGroups = filterFunc(groupsList);

            return personalGroups.Concat(filteredGroups);
        }

        public bool UserIsInConsoleAccessRights(string user)
        {
            return _accessRights.GetAccessRightForEntity(user) != null;
        }

        /// <summary>
        /// Each listed GUID becomes a full-access entry stored under the group's name; a null or
        /// empty list leaves the new record with no group entries.
        /// </summary>
        public void CreateUser(string user, IEnumerable<string> groupGuids = null)
        {
            var accessRight = new clsAccessRight2
            {
                EntityName = user,
                EntityType = EntityType.User
            };

            if (groupGuids != null && groupGuids.Any())
            {
                foreach (var guid in groupGuids)
                {
                    var groupName = _groups.GroupNameFromGuid(guid);
                    accessRight.GroupsConsoleCanAccess.Add(new clsGroupsAccess(groupName, AccessType.GroupAccessFull));
                }
            }

            _accessRights.AddAccessRight(accessRight);
        }

        /// <summary>
        /// Each requested feature key maps to the value of the named field on the user's record; an
        /// unknown user gives a failure response instead.
        /// </summary>
        public ConnectionServiceClient.ApiResponse RetrieveAccessRightsForUser(string user, IEnumerable<AccessRightMapping> rightsRequests)
        {
            var accessRights = _accessRights.GetAccessRightForEntity(user);

            if (accessRights == null)
            {
                return ConnectionServiceClient.ApiResponse.Failure("Unable to find user's access rights", "ed-pro.errors.access-rights.cannot-find");
            }

            var accessRightsResponse = BuildAccessRightsResponse(rightsRequests, accessRights);
            return ConnectionServiceClient.ApiResponse.Successful(accessRightsResponse);
        }

        /// <summary>
        /// An unknown user is refused without calling the assertion.
        /// </summary>
        public bool IsAccessRightAllowed(string accessingUser, System.Func<clsAccessRight2, bool> accessRightsAssertion)
        {
            var accessRight = _accessRights.GetAccessRightForEntity(accessingUser);

            return accessRight != null && accessRightsAssertion(accessRight);
        }

        /// <summary>
        /// Viewing is allowed only when every group the client belongs to allows it; a client in no
        /// groups is allowed, since All over nothing is true.
        /// </summary>
        public bool IsRemoteViewingAllowed(int clientId)
        {
            var groups = _clientsInGroupsProvider.ClientGroups(clientId);
            return groups.All(CheckClients);
        }

        private static bool CheckClients(clsGroup group)
        {
            var isViewingAllowed = group.IsRemoteViewingAllowed();
            // Either "Yes" setting counts; any other value denies.
            return isViewingAllowed == clsGroup.RemoteViewingAllowed.Yes_Allow ||
                   isViewingAllowed == clsGroup.RemoteViewingAllowed.Yes_Auto_Allow;
        }

        private clsGroup FindAccessibleGroup(string accessingUser, string groupGuid)
        {
            return GetAccessibleGroups(accessingUser).FirstOrDefault(g => g.GroupNameAndType.GroupGUID == groupGuid);
        }

        private bool GroupIsManageablePersonalGroup(string groupGuid, clsAccessRight2 accessRights)
        {
            return AllowedToAccessAllPersonalGroups(accessRights) && GroupIsPersonalGroup(groupGuid);
        }

        private bool GroupIsPersonalGroup(string groupGuid)
        {
            return AllPersonalGroups().Any(pg => pg.GroupNameAndType.GroupGUID == groupGuid);
        }

        private IEnumerable<clsGroup> AllPersonalGroups()
        {
            return _groups.CopyOfGroupList.Where(g => g.PersonalGroup);
        }

        private static bool AllowedToAccessAllPersonalGroups(clsAccessRight2 accessRights)
        {
            return accessRights.AllowedToAccessPersonalGroup == PersonalGroupAccessType.AllPersonalGroups;
        }

        private bool IsManagedPolicy(clsGroupPolicy policy)
        {
            // Policies match on ManagedPolicyUuid, not on name.
            var entireNetworkGroup = GetEntireNetworkGroup();
            var managedPolicies = entireNetworkGroup.GroupPolicies.Where(g => g.IsManagedPolicy);

            return managedPolicies.Any(p => p.ManagedPolicyUuid == policy.ManagedPolicyUuid);
        }

        private clsGroup GetEntireNetworkGroup()
        {
            // First throws InvalidOperationException if no group has this GUID.
            return _groups.CopyOfGroupList.First(g => g.GroupNameAndType.GroupGUID == "ENTIRENETWORK");
        }

        /// <summary>
        /// Computer members are compared with the computer name and all other members with the
        /// username, both by exact string equality.
        /// </summary>
        private bool ContainsMatchingMember(clsGroup.clsGroupMember member, string targetUsername, string targetComputer)
        {
            var memberIsComputer = member.MemberFilterType == FilterType.Computer;

            if (memberIsComputer)
            {
                return member.MemberName == targetComputer;
            }
            else
            {
                // member is user.
                return member.MemberName == targetUsername;
            }
        }

        /// <summary>
        /// A group is accessible when its name appears in the record's accessible-group list.
        /// Built-in user and computer groups are then removed unless the settings show them. The
        /// settings are read when this is called, but the group list is only enumerated later, when
        /// the result is used.
        /// </summary>
        public IEnumerable<clsGroup> GetAccessibleGroups(string user)
        {
            var groupsUserHasAccessRightsFor = _accessRights.GetAccessibleGroupsForEntity(user);

            var hasAccessRightsForGroup = (System.Func<clsGroup, bool>)(g => groupsUserHasAccessRightsFor.Any(a => a.GroupName == g.GroupNameAndType.GroupName));
            var accessibleGroups = _groups.Where(hasAccessRightsForGroup);

            if (!_taltetraSettings.ShowBuiltInUserGroups)
            {
                accessibleGroups = accessibleGroups.Where(g => g.GroupNameAndType.GroupType != Definitions.GroupType.BuiltInUserGroup);
            }

            if (!_taltetraSettings.ShowBuiltInComputerGroups)
            {
                accessibleGroups = accessibleGroups.Where(g => g.GroupNameAndType.GroupType != Definitions.GroupType.BuiltInComputerGroup);
            }

            return accessibleGroups;
        }

        /// <summary>
        /// When the user may access all personal groups, every personal group comes first and the
        /// other accessible groups follow, without repeating them.
        /// </summary>
        private IEnumerable<clsGroup> GetAccessibleGroupsWithPersonalGroups(string user)
        {
            var accessibleGroups = GetAccessibleGroups(user);

            var accessRights = _accessRights.GetAccessRightForEntity(user);
            if (accessRights == null || accessRights.AllowedToAccessPersonalGroup != PersonalGroupAccessType.AllPersonalGroups)
            {
                return accessibleGroups;
            }

            var personalGroups = _groups.Where(group => group.PersonalGroup);
            accessibleGroups = personalGroups.Concat(accessibleGroups.Except(personalGroups));

            return accessibleGroups;
        }

        private IEnumerable<clsPolicyAccess> GetAccessiblePolicies(string user)
        {
            return _accessRights.GetAccessRightForEntity(user).PoliciesConsoleCanAccess;
        }

        /// <summary>
        /// Requests that share a Feature key overwrite each other, so the last one wins.
        /// </summary>
        private static JObject BuildAccessRightsResponse(IEnumerable<AccessRightMapping> rightsRequests, clsAccessRight2 accessRights)
        {
            var response = new JObject();
            foreach (var rightRequest in rightsRequests)
            {
                response[rightRequest.Feature] = GetAccessRightValue(accessRights, rightRequest.EdProPropertyName);
            }
            return response;
        }

        /// <summary>
        /// Type.GetField only finds public fields, so a name that matches a property or a private
        /// field gives null and therefore false.
        /// </summary>
        private static JToken GetAccessRightValue(clsAccessRight2 accessRights, string propertyName)
        {
            var field = accessRights.GetType().GetField(propertyName);
            return JToken.FromObject(GetValueFromProperty(accessRights, field, propertyName));
        }

        private static object GetValueFromProperty(clsAccessRight2 accessRights, FieldInfo field, string propertyName)
        {
            if (field == null)
            {
                Log.InfoFormat("Unable to locate access right: {0}, access will be denied to feature", propertyName);
                return false;
            }

            var value = field.GetValue(accessRights);

            // Enum values become "TypeName.Value" strings; for example, a field of type
            // PersonalGroupAccessType holding AllPersonalGroups would yield
            // "PersonalGroupAccessType.AllPersonalGroups". Other values are returned as they are.
            return field.FieldType.IsEnum ? field.FieldType.Name + "." + value : value;
        }

        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
    }
}
