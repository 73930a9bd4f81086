/*
 * Finds an item by policy id and item id, returning null when either is missing; SingleOrDefault
 * throws if more than one policy or item shares the id.
 */
using System;
using System.Linq;

namespace PolicyEngine
{
    public static class ManagedPoliciesExtensions
    {
        public static Item GetItem(this ManagedPolicies policies, Guid policyId, Guid itemId)
        {
            ManagedPolicy policy = policies.SingleOrDefault(mp => mp.Uuid == policyId);

            return policy?.Items.SingleOrDefault(i => i.Uuid == itemId);
        }
    }
}
