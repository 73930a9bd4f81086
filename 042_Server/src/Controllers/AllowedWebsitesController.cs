/*
 * Serves the allow-list endpoints for a group: reading and setting the list's expiry time, reading
 * the list, replacing it wholesale, adding one item, deleting one item and clearing it. Each
 * endpoint checks that the calling user can reach the group and holds the CanUseAllowList right.
 * It then finds the group's allow-list policy in the shared policy store by a name derived from
 * the group name. List edits happen under a lock on the policy's AllowList. After an edit, the
 * change is logged per item through the cloud action logger, the policies are saved, connected
 * clients get an ADDPOLICYITEM or REMOVEPOLICYITEM message, and the lessons service is given the
 * same items. List-changing endpoints that succeed answer with the group's allowed websites, or
 * with an empty list after a clear.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using ConnectionServiceClient;
using GarneRo.Core.Extensions;
using log4net;
using Server.PolicyProfiles;
using Server.Services;

namespace Server.Controllers
{
    public class AllowedWebsitesController : IAllowedWebsitesController
    {
        private readonly clsGroups _groups;
        /// <summary>
        /// Shared policy store. Policies are looked up here by name, and it is flagged and saved
        /// after each list change.
        /// </summary>
        private readonly clsPolicies _policies;
        private readonly IAccessRightsService _accessRights;
        private readonly ICloudActionLoggerService _logger;
        private readonly IMessageHandler _handler;
        /// <summary>
        /// Asked to test expiry straight after a new expiry time is stored.
        /// </summary>
        private readonly ILessonExpirer _expirer;
        /// <summary>
        /// Kept in step with list edits, so lesson data gets the same added or removed items as the
        /// policy.
        /// </summary>
        private readonly ILessonsService _lessonsService;
        private static readonly ILog Log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod()
            .DeclaringType);

        public AllowedWebsitesController(clsGroups groups, clsPolicies policies, IAccessRightsService accessRights,
            ICloudActionLoggerService logger, IMessageHandler handler, ILessonExpirer expirer,
            ILessonsService lessonsService)
        {
            _groups = groups;
            _policies = policies;
            _accessRights = accessRights;
            _logger = logger;
            _handler = handler;
            _expirer = expirer;
            _lessonsService = lessonsService;
        }
        #region API ENDPOINTS

        /// <summary>
        /// Checks run in a fixed order. Group access comes before the allow-list right, so a user
        /// without group access gets "group does not exist" rather than a rights error. The read is
        /// logged before the list lookup, so it is recorded even when the group has no allow list.
        /// </summary>
        [ConnectionServiceGet("manage/allowed-websites-expiry-time")]
        public ApiResponse GetAllowedWebsitesExpiryTime(RequestContext context, string groupGuid)
        {
            if (UserCannotAccessGroup(context.User, groupGuid))
            {
                return GroupDoesNotExistError();
            }

            if (UserIsNotAllowedAccessToAllowList(context.User))
            {
                return InsufficientAccessRightsError();
            }

            LogGetAllowListExpiryTimeAction(context.User, groupGuid);

            var policy = AllowListPolicyForGroup(groupGuid);

            if (policy?.AllowList == null)
            {
                return AllowListDoesNotExistForGroupError();
            }

            return ApiResponse.Successful(policy.AllowAndBlockListExpiryTime);
        }

        private void LogGetAllowListExpiryTimeAction(string user, string groupGuid)
        {
            var groupName = _groups.GroupNameFromGuid(groupGuid);
            _logger.LogGetAllowListExpiryTime(groupName, user);
        }

        [ConnectionServicePost("manage/set-allowed-websites-expiry-time")]
        public ApiResponse SetAllowedWebsitesExpiryTime(RequestContext context, string groupGuid, DateTime expiryTime)
        {
            Log.InfoFormat("SetAllowedWebsitesExpiryTime: for group with guid: {0} and time: {1}", groupGuid, expiryTime);
            if (UserCannotAccessGroup(context.User, groupGuid))
            {
                Log.WarnFormat("SetAllowedWebsitesExpiryTime: failed as user {0} cannot access group with guid: {1}", context.User, groupGuid);
                return GroupDoesNotExistError();
            }

            if (UserIsNotAllowedAccessToAllowList(context.User))
            {
                Log.WarnFormat("SetAllowedWebsitesExpiryTime: failed as user {0} cannot access the allow list for group with guid: {1}", context.User, groupGuid);
                return InsufficientAccessRightsError();
            }

            LogSetAllowListExpiryTimeAction(context.User, groupGuid, expiryTime);

            var policy = AllowListPolicyForGroup(groupGuid);

            if (policy?.AllowList == null)
            {
                return AllowListDoesNotExistForGroupError();
            }

            // The time passes through FixSafariMaxTime before it is stored. The policies are then
            // only flagged as needing a save; SaveChanges is not called here, unlike in the list
            // edits, which go through SavePolicyChanges.
            policy.AllowAndBlockListExpiryTime = expiryTime.FixSafariMaxTime();
            // Runs an expiry test at once, against the time just stored.
            _expirer.TestExpiryNow();
            _policies.ChangesNeedSaving = true;
            return ApiResponse.Successful();
        }

        private void LogSetAllowListExpiryTimeAction(string user, string groupGuid, DateTime expiryTime)
        {
            var groupName = _groups.GroupNameFromGuid(groupGuid);
            _logger.LogSetAllowListExpiryTime(groupName, user, expiryTime);
        }

        /// <summary>
        /// Uses the same check and logging order as the expiry read. The reply comes from the
        /// policy's AllowedWebsites for the group object resolved from the guid.
        /// </summary>
        [ConnectionServiceGet("manage/allowed-websites")]
        public ApiResponse GetAllowedWebsites(RequestContext context, string groupGuid)
        {
            if (UserCannotAccessGroup(context.User, groupGuid))
            {
                return GroupDoesNotExistError();
            }

            if (UserIsNotAllowedAccessToAllowList(context.User))
            {
                return InsufficientAccessRightsError();
            }

            LogOpenAllowListAction(context.User, groupGuid);

            var policy = AllowListPolicyForGroup(groupGuid);

            if (policy?.AllowList == null)
            {
                return AllowListDoesNotExistForGroupError();
            }

            return policy.AllowedWebsites(_groups.GroupFromGuid(groupGuid));
        }

        /// <summary>
        /// Replaces the whole list. The policy lookup comes first, then the access and validity
        /// checks. Only when all pass is the old list cleared: each old item is logged as a
        /// deletion, the policies are saved, REMOVEPOLICYITEM is sent and lesson items are removed.
        /// The new list is then stored: each item is logged as an add, the policies are saved and
        /// ADDPOLICYITEM is sent. Finally the lessons service receives the new items.
        /// </summary>
        [ConnectionServicePost("manage/set-allowed-websites")]
        public ApiResponse SetAllowedWebsites(RequestContext context, string groupGuid,
            AllowedWebsite[] allowedWebsites)
        {

            var policy = AllowListPolicyForGroup(groupGuid);

            if (policy?.AllowList == null)
            {
                Log.WarnFormat("SetAllowedWebsites: failed as allow list does not exist for group with guid: {0}", groupGuid);
                return AllowListDoesNotExistForGroupError();
            }
            var groupAccessCheck = GroupAccessPreCheck(context, groupGuid);
            if (!groupAccessCheck.Success)
            {
                Log.WarnFormat("SetAllowedWebsites: failed as user {0} cannot access group with guid: {1}", context.User, groupGuid);
                return groupAccessCheck;
            }
            var allowedWebsitesCheck = AllowedWebsitesValidityPreCheck(allowedWebsites);
            if (!allowedWebsitesCheck.Success)
            {
                Log.WarnFormat("SetAllowedWebsites: failed as allowed websites list failed validity checks, with group with guid: {0}", groupGuid);
                return allowedWebsitesCheck;
            }

            Log.InfoFormat("SetAllowedWebsites: for group with guid: {0}, setting items to [{1}]", groupGuid, string.Join(",", allowedWebsites.Select(a => a.Item)));
            // The returned response is not used here; the checks this call repeats have already
            // passed above.
            DeleteAllowedWebsitesInternal(context, groupGuid);
            SetAllowedWebsites(context.User, groupGuid, policy, allowedWebsites);
            _lessonsService.AddAllowListItems(groupGuid, allowedWebsites);


            return policy.AllowedWebsites(_groups.GroupFromGuid(groupGuid));
        }

        /// <summary>
        /// Fails the whole batch if any entry is null or has a null Item. An empty string Item
        /// passes, and an empty collection is valid.
        /// </summary>
        private static ApiResponse AllowedWebsitesValidityPreCheck(IEnumerable<AllowedWebsite> allowedWebsites)
        {
            if (allowedWebsites.Any(AllowedWebsiteIsInvalid))
            {
                return InvalidAllowedWebsiteError();
            }
            
            return ApiResponse.Successful();
        }

        /// <summary>
        /// Shared by the write endpoints. It checks group access first, then the CanUseAllowList
        /// right, and returns Successful() when both pass so callers can test Success.
        /// </summary>
        private ApiResponse GroupAccessPreCheck(RequestContext context, string groupGuid)
        {
            if (UserCannotAccessGroup(context.User, groupGuid))
            {
                return GroupDoesNotExistError();
            }

            if (UserIsNotAllowedAccessToAllowList(context.User))
            {
                return InsufficientAccessRightsError();
            }

            return ApiResponse.Successful();
        }

        /// <summary>
        /// The checks run in the order access, validity, then list existence. A duplicate is
        /// reported with the message "Item already exists", but the translation id comes from the
        /// private helper, so the client can tell an allow-list clash from a block-list clash.
        /// </summary>
        [ConnectionServicePost("manage/add-allowed-website")]
        public ApiResponse AddAllowedWebsite(RequestContext context, string groupGuid, AllowedWebsite allowedWebsite)
        {
            var groupAccessCheck = GroupAccessPreCheck(context, groupGuid);
            if (!groupAccessCheck.Success)
            {
                Log.WarnFormat("AddAllowedWebsite: failed as user {0} cannot access group with guid: {1}", context.User, groupGuid);
                return groupAccessCheck;
            }

            var allowedWebsitesCheck = AllowedWebsitesValidityPreCheck(new List<AllowedWebsite> { allowedWebsite });
            if (!allowedWebsitesCheck.Success)
            {
                Log.WarnFormat("AddAllowedWebsite: failed as allowed websites item failed validity checks, with group with guid: {0}", groupGuid);
                return allowedWebsitesCheck;
            }

            Log.InfoFormat("AddAllowedWebsite: for group with guid: {0}, adding item '{1}'", groupGuid, allowedWebsite.Item);
            var policy = AllowListPolicyForGroup(groupGuid);

            if (policy?.AllowList == null)
            {
                return AllowListDoesNotExistForGroupError();
            }

            var result = AddAllowedWebsite(context.User, groupGuid, policy, allowedWebsite);

            if (result.Success)
            {
                // Lessons are updated only after the policy add succeeds, so a rejected duplicate
                // leaves them untouched.
                _lessonsService.AddAllowListItems(groupGuid, new List<AllowedWebsite> { allowedWebsite });
                return policy.AllowedWebsites(_groups.GroupFromGuid(groupGuid));
            }

            return ApiResponse.Failure("Item already exists", result.ErrorTranslationId);
        }

        [ConnectionServicePost("manage/delete-allowed-website")]
        public ApiResponse DeleteAllowedWebsite(RequestContext context, string groupGuid, AllowedWebsite allowedWebsite)
        {
            var groupAccessCheck = GroupAccessPreCheck(context, groupGuid);
            if (!groupAccessCheck.Success)
            {
                Log.WarnFormat("DeleteAllowedWebsite: failed as user {0} cannot access group with guid: {1}", context.User, groupGuid);
                return groupAccessCheck;
            }

            var allowedWebsitesCheck = AllowedWebsitesValidityPreCheck(new List<AllowedWebsite> { allowedWebsite });
            if (!allowedWebsitesCheck.Success)
            {
                Log.WarnFormat("DeleteAllowedWebsite: failed as allowed websites item failed validity checks, with group with guid: {0}", groupGuid);
                return allowedWebsitesCheck;
            }

            Log.InfoFormat("DeleteAllowedWebsite: for group with guid: {0}, deleting item '{1}'", groupGuid, allowedWebsite.Item);
            var policy = AllowListPolicyForGroup(groupGuid);

            if (policy?.AllowList == null)
            {
                return AllowListDoesNotExistForGroupError();
            }

            if (RemovedAllowedWebsite(context.User, groupGuid, policy, allowedWebsite))
            {
                _lessonsService.RemoveAllowListItems(groupGuid, new List<AllowedWebsite>{allowedWebsite});
                return policy.AllowedWebsites(_groups.GroupFromGuid(groupGuid));
            }

            // Reached when no stored name matched the request exactly.
            return ItemDoesNotExistError();
        }

        /// <summary>
        /// Clears the entire list. On success the reply is an empty list, not a fresh read of the
        /// policy's AllowedWebsites.
        /// </summary>
        [ConnectionServicePost("manage/delete-allowed-websites")]
        public ApiResponse DeleteAllowedWebsites(RequestContext context, string groupGuid)
        {
            Log.InfoFormat("DeleteAllowedWebsites: for group with guid: {0}", groupGuid);
            return DeleteAllowedWebsitesInternal(context, groupGuid);
        }

        private ApiResponse DeleteAllowedWebsitesInternal(RequestContext context, string groupGuid)
        {
            var groupAccessCheck = GroupAccessPreCheck(context, groupGuid);
            if (!groupAccessCheck.Success)
            {
                return groupAccessCheck;
            }

            // Existence is checked here, so the helpers below, which lock on policy.AllowList, are
            // reached only when that list is not null.
            if (AllowListPolicyForGroup(groupGuid)?.AllowList == null)
            {
                return AllowListDoesNotExistForGroupError();
            }

            DeleteAllowedWebsitesFromPolicy(context, groupGuid);
            // Lesson items are removed even when the list was already empty. Client notification
            // in ClearPolicyList happens only when there was something to clear.
            _lessonsService.RemoveAllAllowListItems(groupGuid);
            
            return ApiResponse.Successful(new List<AllowedWebsite>());
        }

        private void DeleteAllowedWebsitesFromPolicy(RequestContext context, string groupGuid)
        {
            var policy = AllowListPolicyForGroup(groupGuid);

            // Deletions are logged while holding the same lock that ClearPolicyList takes again.
            // C# lock is reentrant on one thread, so the nested lock does not block, and no other
            // locked edit can run between logging and clearing.
            lock (policy.AllowList)
            {
                LogDeleteAll(context, groupGuid, policy);
                ClearPolicyList(policy);
            }
        }

        private void ClearPolicyList(clsPolicy policy)
        {
            lock (policy.AllowList)
            {
                // An already empty list leads to no save and no message.
                if (policy.AllowList.Any())
                {
                    // Snapshots the items before Clear, so the REMOVEPOLICYITEM message can still
                    // name them.
                    var items = policy.AllowList.ToList();
                    policy.AllowList.Clear();
                    SavePolicyChanges();

                    _handler.NotifyAllClients("REMOVEPOLICYITEM",
                        PolicyItemMessageBuilder.FormatRemovePolicyItemMessage(policy.PolicyName, items));
                }
            }
        }

        /// <summary>
        /// Builds a throwaway AllowedWebsite per stored item, carrying the item name and who added
        /// it, only so the single-item deletion logger can be reused.
        /// </summary>
        private void LogDeleteAll(RequestContext context, string groupGuid, clsPolicy policy)
        {
            policy.AllowList.ForEach(a =>
                LogDeleteFromAllowListAction(context.User, groupGuid, new AllowedWebsite()
                {
                    Item = a.ItemName, Creator = a.WhoAddedItem
                }));
        }
        #endregion API ENDPOINTS


        /// <summary>
        /// Collects the matching items first, so the notification can carry them. It then removes
        /// every entry whose ItemName equals the request exactly, which is case-sensitive. With
        /// "Example.com" stored, a request for "example.com" removes nothing and returns false,
        /// even though adding it would be rejected as a duplicate. Logging, saving and notifying
        /// run outside the lock, and once per request even if several items matched.
        /// </summary>
        private bool RemovedAllowedWebsite(string user, string groupGuid, clsPolicy policy, AllowedWebsite allowedWebsite)
        {
            List<clsAllowListItem> items;
            
            lock (policy.AllowList)
            {
                items = policy.AllowList.FindAll(a => a.ItemName == allowedWebsite.Item).ToList();
                
                if (policy.AllowList.RemoveAll(a => a.ItemName == allowedWebsite.Item) <= 0)
                {
                    return false;
                }
            }

            LogDeleteFromAllowListAction(user, groupGuid, allowedWebsite);
            SavePolicyChanges();

            _handler.NotifyAllClients("REMOVEPOLICYITEM",
                PolicyItemMessageBuilder.FormatRemovePolicyItemMessage(policy.PolicyName, items));

            return true;
        }

        private static bool AllowedWebsiteIsInvalid(AllowedWebsite allowedWebsite)
        {
            return allowedWebsite?.Item == null;
        }


        /// <summary>
        /// Each of these loggers resolves the group name from the guid, so logged actions carry the
        /// group name rather than the guid.
        /// </summary>
        private void LogAddToAllowListAction(string user, string groupGuid, string allowedWebsite)
        {
            var groupName = _groups.GroupNameFromGuid(groupGuid);
            _logger.LogAddToAllowList(groupName, user, allowedWebsite);
        }

        private void LogOpenAllowListAction(string user, string groupGuid)
        {
            var groupName = _groups.GroupNameFromGuid(groupGuid);
            _logger.LogOpenAllowList(groupName, user);
        }



        private void LogDeleteFromAllowListAction(string user, string groupGuid, AllowedWebsite allowedWebsite)
        {
            var groupName = _groups.GroupNameFromGuid(groupGuid);
            _logger.LogDeleteFromAllowList(groupName, user, allowedWebsite.Item);
        }

        /// <summary>
        /// Builds the new items outside the lock, then swaps the list reference in one step under a
        /// lock on the old list. Every item is stamped with the calling user as WhoAddedItem; any
        /// Creator on the incoming websites is not used.
        /// </summary>
        private void SetAllowedWebsites(string user, string groupGuid, clsPolicy policy, AllowedWebsite[] allowedWebsites)
        {
            var allowList =
                allowedWebsites.Select(s => CreateAllowListItem(user, s))
                    .ToList();
            
            lock (policy.AllowList)
            {
                policy.AllowList = allowList;
            }

            LogSaveAndNotifyClientsOfAllowedWebsites(user, groupGuid, policy, allowList);
        }

        /// <summary>
        /// Writes one log entry per item, then does one save and sends one ADDPOLICYITEM message
        /// carrying all the items. Both the single add and the full replace go through here.
        /// </summary>
        private void LogSaveAndNotifyClientsOfAllowedWebsites(string user, string groupGuid, clsPolicy policy, List<clsAllowListItem> allowListItems)
        {
            foreach (var item in allowListItems)
            {
                LogAddToAllowListAction(user, groupGuid, item.ItemName);
            }

            SavePolicyChanges();

            _handler.NotifyAllClients("ADDPOLICYITEM",
                PolicyItemMessageBuilder.FormatAddPolicyItemsMessage(policy.PolicyName, allowListItems));
        }

        /// <summary>
        /// Carries success and, on failure, the translation id that shows which list already holds
        /// the name.
        /// </summary>
        private class AddAllowedWebsiteResult
        {
            public bool Success { get; set; }
            public string ErrorTranslationId { get; set; }
        }

        private AddAllowedWebsiteResult AddAllowedWebsite(string user, string groupGuid, clsPolicy policy, AllowedWebsite allowedWebsite)
        {
            var item = CreateAllowListItem(user, allowedWebsite);
            lock (policy.AllowList)
            {
                // Duplicates are found case-insensitively by lower-casing both names, so a stored
                // "Example.com" blocks adding "example.com".
                if (policy.AllowList.Any(i => i.ItemName.ToLower() == item.ItemName.ToLower()))
                {
                    Log.WarnFormat("AddAllowedWebsite: failed as allowed websites item already exists in allow list for group with guid: {0}", groupGuid);
                    return new AddAllowedWebsiteResult { Success = false, ErrorTranslationId = "ed-pro.errors.allowed-websites.already-exists" };
                }


                // Also rejects a name found in the BlockList of this same policy object. That
                // check runs under the allow-list lock.
                if (policy.BlockList.Any(i => i.ItemName.ToLower() == item.ItemName.ToLower()))
                {
                    Log.WarnFormat("AddAllowedWebsite: failed as allowed websites item already exists in block list for group with guid: {0}", groupGuid);
                    return new AddAllowedWebsiteResult { Success = false, ErrorTranslationId = "ed-pro.errors.blocked-websites.already-exists" };
                }


                policy.AllowList.Add(item);
            }
            // Logging, saving and notifying happen after the lock is released, keeping them out of
            // the locked region.
            LogSaveAndNotifyClientsOfAllowedWebsites(user, groupGuid, policy, new List<clsAllowListItem> { item });
            return new AddAllowedWebsiteResult { Success = true }; 
        }

        /// <summary>
        /// Every item gets AllowedWebite set to AnswerType.Websites and WhoAddedItem set to the
        /// requesting user.
        /// </summary>
        private static clsAllowListItem CreateAllowListItem(string user, AllowedWebsite allowedWebsite)
        {
            return new clsAllowListItem
            {
                AllowedWebite = AnswerType.Websites,
                ItemName = allowedWebsite.Item,
                WhoAddedItem = user
            };
        }

        private bool UserCannotAccessGroup(string user, string groupGuid)
        {
            return !_accessRights.CanAccessGroup(user, groupGuid);
        }

        /// <summary>
        /// True when the user's rights fail the CanUseAllowList test.
        /// </summary>
        private bool UserIsNotAllowedAccessToAllowList(string user)
        {
            return !_accessRights.IsAccessRightAllowed(user, r => r.CanUseAllowList);
        }

        /// <summary>
        /// Finds the policy by a name built from the group name, so a group named "Year 7" maps to
        /// "&lt;Year 7 Allow List&gt;". The result of FindPolicy is returned as is; callers guard
        /// it with ?. before use.
        /// </summary>
        private clsPolicy AllowListPolicyForGroup(string groupGuid)
        {
            var groupName = _groups.GroupNameFromGuid(groupGuid);
            var policyName = $"<{groupName} Allow List>";
            return _policies.FindPolicy(policyName);
        }

        /// <summary>
        /// Uses the same naming scheme with "Block List", so "Year 7" maps to "&lt;Year 7 Block
        /// List&gt;".
        /// </summary>
        private clsPolicy BlockListPolicyForGroup(string groupGuid)
        {
            var groupName = _groups.GroupNameFromGuid(groupGuid);
            var policyName = $"<{groupName} Block List>";
            return _policies.FindPolicy(policyName);
        }

        /// <summary>
        /// Sets the dirty flag before calling SaveChanges. The expiry setter sets only the flag.
        /// </summary>
        private void SavePolicyChanges()
        {
            _policies.ChangesNeedSaving = true;
            _policies.SaveChanges();
        }

        /// <summary>
        /// Each error helper pairs an English message with a translation id for the client.
        /// </summary>
        private static ApiResponse InvalidAllowedWebsiteError()
        {
            return ApiResponse.Failure("Invalid allowed website", "ed-pro.errors.allowed-websites.invalid-website");
        }

        private static ApiResponse GroupDoesNotExistError()
        {
            return ApiResponse.Failure("Group does not exist", "ed-pro.errors.allowed-websites.group-does-not-exist");
        }



        private static ApiResponse InsufficientAccessRightsError()
        {
            return ApiResponse.Failure("Insufficient access rights", "ed-pro.errors.allowed-websites.insufficient-access-rights");
        }

        private static ApiResponse AllowListDoesNotExistForGroupError()
        {
            return ApiResponse.Failure("Allow list does not exist for group", "ed-pro.errors.allowed-websites.list-does-not-exist");
        }

        private static ApiResponse ItemDoesNotExistError()
        {
            return ApiResponse.Failure("Item does not exist", "ed-pro.errors.allowed-websites.does-not-exist");
        }
    }
}
