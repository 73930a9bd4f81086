/*
 * Builds policy-item messages as one string: the policy name, a U+0002 separator, then each
 * allow-list or block-list item's own string form joined by U+0003. Each public method serialises
 * its items with a private helper and then concatenates.
 */
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;

namespace Server.Controllers
{
    public static class PolicyItemMessageBuilder
    {
        public static string FormatAddPolicyItemsMessage(string policyName, IEnumerable<clsAllowListItem> items)
        {
            var serialisedItems = SerialiseAllowListItems(items);
            return policyName + '\u0002' + string.Join('\u0003'.ToString(), serialisedItems);
        }

        public static string FormatAddPolicyItemsMessage(string policyName, IEnumerable<clsBlockListItem> items)
        {
            var serialisedItems = SerialiseBlockListItems(items);
            return policyName + '\u0002' + string.Join('\u0003'.ToString(), serialisedItems);
        }

        /// <summary>
        /// Gives the same string as the add overload for identical inputs.
        /// </summary>
        public static string FormatRemovePolicyItemMessage(string policyName, IEnumerable<clsAllowListItem> items)
        {
            var serialisedItems = SerialiseAllowListItems(items);
            return policyName + '\u0002' + string.Join('\u0003'.ToString(), serialisedItems);
        }

        public static string FormatRemovePolicyItemMessage(string policyName, IEnumerable<clsBlockListItem> items)
        {
            var serialisedItems = SerialiseBlockListItems(items);
            return policyName + '\u0002' + string.Join('\u0003'.ToString(), serialisedItems);
        }

        private static IEnumerable<string> SerialiseAllowListItems(IEnumerable<clsAllowListItem> items)
        {
            // ToList calls the conversion for every item once, before joining.
            return items.Select(i => i.GetAllowedItemAsString()).ToList();
        }

        private static IEnumerable<string> SerialiseBlockListItems(IEnumerable<clsBlockListItem> items)
        {
            return items.Select(i => i.GetBlockedItemAsString()).ToList();
        }
    }
}
