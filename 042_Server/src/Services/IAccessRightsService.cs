/*
 * Central contract for deciding what a console user may reach. It offers feature checks that
 * return an ApiResponse, true-or-false checks on groups, policies and clients, and queries that
 * narrow group lists to the visible, manageable or accessible ones. It also creates users,
 * retrieves rights, and looks up the clients in groups.
 */
using System;
using System.Collections.Generic;
using ApplicationDataDLL;
using ApplicationDataDLL.EdPro.Console;
using ConnectionServiceClient;
using Definitions;
using Server.Controllers;

namespace Server.Services
{
    public interface IAccessRightsService
    {
        ApiResponse CheckFeatureAccessForActiveClients(FeatureName featureName, RequestContext context,
            ClientDetails[] clients, GroupType builtInGroupType);

        /// <summary>
        /// builtInGroupType defaults to BuiltInUserGroup when it is not given.
        /// </summary>
        ApiResponse IsFeatureAllowed(string user, FeatureName feature, GroupType builtInGroupType = GroupType.BuiltInUserGroup);

        /// <summary>
        /// Applies a caller-supplied test to the user's clsAccessRight2, so any single right can be
        /// checked without a dedicated method.
        /// </summary>
        bool IsAccessRightAllowed(string accessingUser, Func<clsAccessRight2, bool> accessRightsAssertion);
        /// <summary>
        /// Takes group names. CanAccessGroupsByGuid below is the same check keyed by group guid.
        /// </summary>
        bool CanAccessGroups(string accessingUser, params string[] groupNames);
        bool CanAccessGroup(string accessingUser, string groupGuid);
        bool CanAccessPolicy(string accessingUser, clsGroupPolicy policyName);

        bool CanManagePoliciesForGroup(string accessingUser, string groupGuid);
        bool UserIsInConsoleAccessRights(string user);
        bool CanAccessClient(RequestContext context, ClientDetails client);
        bool CanAccessClients(RequestContext context, IEnumerable<ClientDetails> clients);

        /// <summary>
        /// Gets all accessible groups from a list of groups that the user should have control over
        /// </summary>
        IEnumerable<clsGroup> GetManageableGroups(string accessingUser, IEnumerable<clsGroup> groups);

        /// <summary>
        /// groupGuids is optional and defaults to null.
        /// </summary>
        void CreateUser(string user, IEnumerable<string> groupGuids = null);

        ApiResponse RetrieveAccessRightsForUser(string user, IEnumerable<AccessRightMapping> rightsRequests);

        ClientDetails[] GetActiveClientDetailsFromGroups(string[] groups);

        IEnumerable<clsGroup> GetVisibleGroups(string accessingUser, IEnumerable<clsGroup> groups);

        ApiResponse CheckFeatureAccessForAllClients(FeatureName featureName, RequestContext context,
            ClientDetails[] clients, GroupType builtInGroupType);

        IEnumerable<clsGroup> GetAccessibleGroups(string user);
        bool IsRemoteViewingAllowed(int clientId);
        bool CanAccessGroupsByGuid(string accessingUser, params string[] groupGuids);
        IEnumerable<IClient> GetClientsInGroups(IEnumerable<string> groups);
        IEnumerable<IClient> GetUserAccessibleClients(string user);
    }
}
