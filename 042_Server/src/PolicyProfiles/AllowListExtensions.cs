/*
 * Turns a policy's allow list into AllowedWebsite entries for a group and wraps them in a
 * successful ApiResponse. An entry gets the context "lesson" when its exact name also appears in
 * the allowed websites of the group's current lesson.
 */
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using ConnectionServiceClient;
using Server.Controllers;

namespace Server.PolicyProfiles
{
    public static class AllowListExtensions
    {
        public static ApiResponse AllowedWebsites(this clsPolicy policy, clsGroup group)
        {
            var allowed = AllowedWebsites(policy.AllowList, group);
            return ApiResponse.Successful(allowed, "Success", "response.success");
        }

        public static IEnumerable<AllowedWebsite> AllowedWebsites(this IEnumerable<clsAllowListItem> allowList, clsGroup group)
        {
            // Lazy projection: entries are built only when the response enumerates them, and a
            // group with no lesson leaves every context empty.
            return allowList.Select(a => CreateAllowedWebsite(a, group));
        }
        
        private static AllowedWebsite CreateAllowedWebsite(clsAllowListItem a, clsGroup group)
        {
            return new AllowedWebsite
            {
                Item = a.ItemName,
                Creator = a.WhoAddedItem,
                Context = group.Lesson != null && group.Lesson.AllowedWebsites.Any(i => i == a.ItemName)
                    ? "lesson"
                    : ""
            };
        }
    }
}
