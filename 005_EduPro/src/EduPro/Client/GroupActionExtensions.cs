/*
 * Extension helpers that match a severity against an action's string and find the actionable
 * policy for a capture.
 */
using Definitions;
using PolicyEngine;
using System.Linq;

namespace EduPro.Client
{
    public static class GroupActionExtensions
    {
        public static bool EquivalentTo(this SeverityLevel level, string levelAsString)
        {
            // This is an exact, case-sensitive match on the enum's name.
            return level.ToString() == levelAsString;
        }

        public static ActionablePolicy FindActionablePolicy(this GroupActions groupActions, System.Guid? policyGuid,
            string policyName)
        {
            // The GUID lookup wins. A null GUID, or one with no match, falls back to matching by
            // policy name.
            return FindByGuid(groupActions, policyGuid) ?? FindByName(groupActions, policyName);
        }

        private static ActionablePolicy FindByGuid(GroupActions groupActions, System.Guid? policyGuid)
        {
            return policyGuid != null
                ? groupActions.ActionablePolicies.FirstOrDefault(p => p.PolicyGUID == policyGuid)
                : null;
        }

        private static ActionablePolicy FindByName(GroupActions groupActions, string policyName)
        {
            // Returns null when no policy has that name.
            return groupActions.ActionablePolicies.FirstOrDefault(p => p.PolicyName == policyName);
        }
    }
}
