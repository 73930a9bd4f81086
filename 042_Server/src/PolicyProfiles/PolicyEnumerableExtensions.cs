/*
 * Filters policies to those whose named property, read as text, is one of the filter's values.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using MsmProfiles;

namespace Server.PolicyProfiles
{
    public static class PolicyEnumerableExtensions
    {
        public static IEnumerable<clsPolicy> Filter(this IEnumerable<clsPolicy> policies,
            PoliciesRetrievalSchemeFilter filter)
        {
            return policies.Where(policy => PolicyMatchesFilter(filter, policy));
        }

        private static bool PolicyMatchesFilter(PoliciesRetrievalSchemeFilter filter, clsPolicy policy)
        {
            // Unlike the group-policy Filter, nothing is caught here: an unknown property or a
            // null value throws when the sequence is enumerated.
            var value = policy.GetPropertyValueAsString(filter.Property);

            return filter.Values.Contains(value);
        }
    }
}
