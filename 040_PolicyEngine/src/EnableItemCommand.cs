/*
 * Enables one item, returning ItemNotChanged when the policy or item is missing or the item is
 * already enabled, and ItemChanged otherwise.
 */
using System;

namespace PolicyEngine
{
    public class EnableItemCommand : IManagedPolicyItemCommand
    {
        public ItemUpdateState UpdateItem(ManagedPolicies managedPolicies, Guid policyId, Guid itemId)
        {
            Item itemToEnable = managedPolicies.GetItem(policyId, itemId);
            if (itemToEnable == null || itemToEnable.Enabled == true)
            {
                return ItemUpdateState.ItemNotChanged;
            }

            managedPolicies.EnableItem(itemToEnable);
            return ItemUpdateState.ItemChanged;
        }
    }
}
