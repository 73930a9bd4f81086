/*
 * Disables one item, returning ItemNotChanged when the policy or item is missing or the item is
 * already disabled, and ItemChanged otherwise.
 */
using System;

namespace PolicyEngine
{
    public class DisableItemCommand : IManagedPolicyItemCommand
    {
        public ItemUpdateState UpdateItem(ManagedPolicies managedPolicies, Guid policyId, Guid itemId)
        {
            Item itemToDisable = managedPolicies.GetItem(policyId, itemId);
            if (itemToDisable == null || itemToDisable.Enabled == false)
            {
                return ItemUpdateState.ItemNotChanged;
            }

            managedPolicies.DisableItem(itemToDisable);
            return ItemUpdateState.ItemChanged;
        }
    }
}
