/*
 * Extension helpers that build filtered copies of a clsAccessRight2, dropping the group and policy
 * rights whose names appear in the given lists.
 */
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;

namespace Server.CleverService
{
    public static class AccessRightsExtensions
    {
        public static string GetGroupNameFromPolicyName(this clsPolicyAccess policy)
        {
            return policy.GetPolicyGroupName();
        }

        public static List<clsPolicyAccess> RemovePolicyAccessRights(this clsAccessRight2 accessRights,
            IReadOnlyCollection<clsPolicyAccess> rightsToRemove)
        {
            // A policy is kept only if no entry to remove has the same PolicyName; AccessType is
            // ignored. An empty removal list keeps everything.
            return accessRights.PoliciesConsoleCanAccess
                .Where(policyAccess => rightsToRemove.All(p => p.PolicyName != policyAccess.PolicyName)).ToList();
        }

        public static List<clsGroupsAccess> RemoveGroupAccessRights(this clsAccessRight2 accessRights,
            IReadOnlyCollection<clsGroupsAccess> rightsToRemove)
        {
            return accessRights.GroupsConsoleCanAccess
                .Where(groupAccess => rightsToRemove.All(g => g.GroupName != groupAccess.GroupName)).ToList();
        }

        public static clsAccessRight2 RemoveSelectAccessRights(this clsAccessRight2 accessRights,
            IReadOnlyCollection<clsGroupsAccess> groupAccessToRemove, IReadOnlyCollection<clsPolicyAccess> policyAccessToRemove)
        {
            // The filtered lists are built from the original and assigned to the clone, so the
            // original's list properties are not reassigned.
            var newAccessRights = accessRights.Clone();
            newAccessRights.GroupsConsoleCanAccess = RemoveGroupAccessRights(accessRights, groupAccessToRemove);
            newAccessRights.PoliciesConsoleCanAccess = RemovePolicyAccessRights(accessRights, policyAccessToRemove);
            return newAccessRights;
        }
    }
}
