/*
 * Links group policies to policies by PolicyName, using ordinal, case-sensitive string equality.
 * It also filters group policies by a scheme filter whose property is read through reflection.
 * Results are lazy LINQ sequences, so lookups and exceptions happen only when they are enumerated.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using MsmProfiles;

namespace Server.PolicyProfiles
{
    public static class GroupPolicyEnumerableExtensions
    {
        /// <summary>
        /// Returns null when no group policy has this policy's name; when several do, the first one
        /// wins.
        /// </summary>
        public static clsGroupPolicy GroupPolicyForPolicy(this IEnumerable<clsGroupPolicy> groupPolicies, clsPolicy policy)
        {
            return groupPolicies.FirstOrDefault(p =>p.PolicyName == policy.PolicyName);
        }
        
        /// <summary>
        /// Yields one policy per group policy, in group-policy order. A group policy whose name has
        /// no matching policy makes First throw InvalidOperationException during enumeration, so
        /// input not known to match can be narrowed with MatchingGroupPolicies first.
        /// </summary>
        public static IEnumerable<clsPolicy> MatchingPolicies(this IEnumerable<clsGroupPolicy> groupPolicies, IEnumerable<clsPolicy> policies)
        {
            return groupPolicies.Select(groupPolicy =>
                policies.First(policy => policy.PolicyName == groupPolicy.PolicyName));
        }
        
        public static IEnumerable<clsGroupPolicy> MatchingGroupPolicies(this IEnumerable<clsGroupPolicy> groupPolicies, IEnumerable<clsPolicy> policies)
        {
            return groupPolicies.Where(groupPolicy => GroupPolicyNameMatchesPolicyName(policies, groupPolicy));
        }
        
        public static IEnumerable<clsGroupPolicy> Filter(this IEnumerable<clsGroupPolicy> groupPolicies,
            PoliciesRetrievalSchemeFilter filter)
        {
            return groupPolicies.Where(policy => PolicyMatchesFilter(filter, policy));
        }

        /// <summary>
        /// An unknown property name or a null property value makes GetPropertyValueAsString throw.
        /// The catch turns that, and any other failure, into a non-match, so the group policy is
        /// filtered out.
        /// </summary>
        private static bool PolicyMatchesFilter(PoliciesRetrievalSchemeFilter filter, clsGroupPolicy policy)
        {
            try
            {
                var value = policy.GetPropertyValueAsString(filter.Property);

                return filter.Values.Contains(value);
            }
            catch (Exception)
            {
                return false;
            }
        }
        
         private static bool GroupPolicyNameMatchesPolicyName(IEnumerable<clsPolicy> policies, clsGroupPolicy groupPolicy)
        {
            return policies.Any(policy => policy.PolicyName == groupPolicy.PolicyName);
        }
    }
}
