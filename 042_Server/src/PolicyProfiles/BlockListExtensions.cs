/*
 * Turns a policy's block list into BlockedWebsite entries for a group, keeping only items whose
 * BlockedURL is AnswerType.Yes. Items that the group's current lesson also blocks under the exact
 * same name are marked "lesson".
 */
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using ConnectionServiceClient;
using Server.Controllers;

namespace Server.PolicyProfiles
{
    public static class BlockListExtensions
    {
        public static ApiResponse BlockedWebsites(this clsPolicy policy, clsGroup group)
        {
            var blockedWebsites = BlockedWebsites(policy.BlockList, group);
            return ApiResponse.Successful(blockedWebsites, "Success", "response.success");
        }

        public static IEnumerable<BlockedWebsite> BlockedWebsites(this IEnumerable<clsBlockListItem> blockList, clsGroup group)
        {
            // Items with any other answer are filtered out here, so they never reach the response.
            var tesm = blockList.Where(item => item.BlockedURL == AnswerType.Yes);
            
            return tesm.Select(a => CreateBlockedWebsite(a, group));
        }

        /// <summary>
        /// The lesson match is a case-sensitive string comparison; an empty context means there is
        /// no lesson, or the lesson does not list the item.
        /// </summary>
        private static BlockedWebsite CreateBlockedWebsite(clsBlockListItem a, clsGroup group)
        {
            return new BlockedWebsite
            {
                Item = a.ItemName,
                Creator = a.WhoAddedItem,
                Context =
                    @group.Lesson != null && @group.Lesson.BlockedWebsites.Any(i => i == a.ItemName) ? "lesson" : ""
            };
        }
    }
}
