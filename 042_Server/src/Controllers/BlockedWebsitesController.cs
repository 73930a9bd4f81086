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
    public class BlockedWebsitesController : IBlockedWebsitesController
    {
        private readonly clsGroups _groups;
        private readonly clsPolicies _policies;
        private readonly IAccessRightsService _accessRights;
        private readonly ICloudActionLoggerService _logger;
        private readonly IMessageHandler _handler;
        private readonly ILessonExpirer _expirer;
        private readonly ILessonsService _lessonsService;
        private static readonly ILog Log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod()
            .DeclaringType);

        public BlockedWebsitesController(clsGroups groups, clsPolicies policies, IAccessRightsService accessRights,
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

        [ConnectionServiceGet("manage/blocked-websites-expiry-time")]
        public ApiResponse GetBlockedWebsitesExpiryTime(RequestContext context, string groupGuid)
        {
            var groupAccessCheck = GroupAccessPreCheck(context, groupGuid);
            if (!groupAccessCheck.Success)
            {
                return groupAccessCheck;
            }

            _logger.LogGetBlockListExpiryTime(_groups.GroupNameFromGuid(groupGuid), context.User);

            var policy = BlockListPolicyForGroup(groupGuid);

            if (policy?.BlockList == null)
            {
                return BlockListDoesNotExistForGroupError();
            }

            return ApiResponse.Successful(policy.AllowAndBlockListExpiryTime);
        }

        [ConnectionServicePost("manage/set-blocked-websites-expiry-time")]
        public ApiResponse SetBlockedWebsitesExpiryTime(RequestContext context, string groupGuid, DateTime expiryTime)
        {
            Log.InfoFormat("SetBlockedWebsitesExpiryTime: for group with guid: {0} and time: {1}", groupGuid, expiryTime);
            var groupAccessCheck = GroupAccessPreCheck(context, groupGuid);
            if (!groupAccessCheck.Success)
            {
                Log.WarnFormat("SetBlockedWebsitesExpiryTime: failed as user {0} cannot access the block list for group with guid: {1}", context.User, groupGuid);
                return groupAccessCheck;
            }

            _logger.LogSetBlockListExpiryTime(_groups.GroupNameFromGuid(groupGuid), context.User, expiryTime);

            var policy = BlockListPolicyForGroup(groupGuid);

            if (policy?.BlockList == null)
            {
                return BlockListDoesNotExistForGroupError();
            }

            policy.AllowAndBlockListExpiryTime = expiryTime.FixSafariMaxTime();
            _expirer.TestExpiryNow();
            _policies.ChangesNeedSaving = true;
            return ApiResponse.Successful();
        }

        [ConnectionServiceGet("manage/blocked-websites")]
        public ApiResponse GetBlockedWebsites(RequestContext context, string groupGuid)
        {
            var groupAccessCheck = GroupAccessPreCheck(context, groupGuid);
            if (!groupAccessCheck.Success)
            {
                return groupAccessCheck;
            }

            _logger.LogOpenBlockList(_groups.GroupNameFromGuid(groupGuid), context.User);

            var policy = BlockListPolicyForGroup(groupGuid);

            if (policy?.BlockList == null)
            {
                return BlockListDoesNotExistForGroupError();
            }

            return policy.BlockedWebsites(_groups.GroupFromGuid(groupGuid));
        }

        [ConnectionServicePost("manage/set-blocked-websites")]
        public ApiResponse SetBlockedWebsites(RequestContext context, string groupGuid, BlockedWebsite[] blockedWebsites)
        {
            var policy = BlockListPolicyForGroup(groupGuid);

            if (policy?.BlockList == null)
            {
                Log.WarnFormat("SetBlockedWebsites: failed as block list does not exist for group with guid: {0}", groupGuid);
                return BlockListDoesNotExistForGroupError();
            }

            var groupAccessCheck = GroupAccessPreCheck(context, groupGuid);
            if (!groupAccessCheck.Success)
            {
                return groupAccessCheck;
            }

            if (blockedWebsites.Any(BlockedWebsiteIsInvalid))
            {
                return InvalidBlockedWebsiteError();
            }

            Log.InfoFormat("SetBlockedWebsites: for group with guid: {0}, setting items to [{1}]", groupGuid, string.Join(",", blockedWebsites.Select(a => a.Item)));
            DeleteBlockedWebsitesInternal(context, groupGuid);
            var blockList = blockedWebsites.Select(s => CreateBlockListItem(context.User, s)).ToList();

            lock (policy.BlockList)
            {
                policy.BlockList = blockList;
            }

            LogSaveAndNotifyClientsOfBlockedWebsites(context.User, groupGuid, policy, blockList);
            _lessonsService.AddBlockListItems(groupGuid, blockedWebsites);

            return policy.BlockedWebsites(_groups.GroupFromGuid(groupGuid));
        }

        [ConnectionServicePost("manage/add-blocked-website")]
        public ApiResponse AddBlockedWebsite(RequestContext context, string groupGuid, BlockedWebsite blockedWebsite)
        {
            var groupAccessCheck = GroupAccessPreCheck(context, groupGuid);
            if (!groupAccessCheck.Success)
            {
                Log.WarnFormat("AddBlockedWebsite: failed as user {0} cannot access group with guid: {1}", context.User, groupGuid);
                return groupAccessCheck;
            }

            if (BlockedWebsiteIsInvalid(blockedWebsite))
            {
                return InvalidBlockedWebsiteError();
            }

            Log.InfoFormat("AddBlockedWebsite: for group with guid: {0}, adding item '{1}'", groupGuid, blockedWebsite.Item);
            var policy = BlockListPolicyForGroup(groupGuid);

            if (policy?.BlockList == null)
            {
                return BlockListDoesNotExistForGroupError();
            }

            var item = CreateBlockListItem(context.User, blockedWebsite);
            lock (policy.BlockList)
            {
                if (policy.BlockList.Any(i => i.ItemName.ToLower() == item.ItemName.ToLower()))
                {
                    return ApiResponse.Failure("Item already exists", "ed-pro.errors.blocked-websites.already-exists");
                }

                if (policy.AllowList.Any(i => i.ItemName.ToLower() == item.ItemName.ToLower()))
                {
                    return ApiResponse.Failure("Item already exists", "ed-pro.errors.allowed-websites.already-exists");
                }

                policy.BlockList.Add(item);
            }

            LogSaveAndNotifyClientsOfBlockedWebsites(context.User, groupGuid, policy, new List<clsBlockListItem> { item });
            _lessonsService.AddBlockListItems(groupGuid, new List<BlockedWebsite> { blockedWebsite });
            return policy.BlockedWebsites(_groups.GroupFromGuid(groupGuid));
        }

        [ConnectionServicePost("manage/delete-blocked-website")]
        public ApiResponse DeleteBlockedWebsite(RequestContext context, string groupGuid, BlockedWebsite blockedWebsite)
        {
            var groupAccessCheck = GroupAccessPreCheck(context, groupGuid);
            if (!groupAccessCheck.Success)
            {
                return groupAccessCheck;
            }

            if (BlockedWebsiteIsInvalid(blockedWebsite))
            {
                return InvalidBlockedWebsiteError();
            }

            Log.InfoFormat("DeleteBlockedWebsite: for group with guid: {0}, deleting item '{1}'", groupGuid, blockedWebsite.Item);
            var policy = BlockListPolicyForGroup(groupGuid);
            if (policy?.BlockList == null)
            {
                return BlockListDoesNotExistForGroupError();
            }

            List<clsBlockListItem> items;

            lock (policy.BlockList)
            {
                items = policy.BlockList.FindAll(a => a.ItemName == blockedWebsite.Item).ToList();
                if (policy.BlockList.RemoveAll(a => a.ItemName == blockedWebsite.Item) <= 0)
                {
                    return ItemDoesNotExistError();
                }
            }

            _logger.LogDeleteFromBlockList(_groups.GroupNameFromGuid(groupGuid), context.User, blockedWebsite.Item);
            SavePolicyChanges();
            _handler.NotifyAllClients("REMOVEPOLICYITEM", PolicyItemMessageBuilder.FormatRemovePolicyItemMessage(policy.PolicyName, items));
            _lessonsService.RemoveBlockListItems(groupGuid, new List<BlockedWebsite> { blockedWebsite });

            return policy.BlockedWebsites(_groups.GroupFromGuid(groupGuid));
        }

        [ConnectionServicePost("manage/delete-blocked-websites")]
        public ApiResponse DeleteBlockedWebsites(RequestContext context, string groupGuid)
        {
            Log.InfoFormat("DeleteBlockedWebsites: for group with guid: {0}", groupGuid);
            return DeleteBlockedWebsitesInternal(context, groupGuid);
        }
        #endregion API ENDPOINTS

        private ApiResponse DeleteBlockedWebsitesInternal(RequestContext context, string groupGuid)
        {
            var groupAccessCheck = GroupAccessPreCheck(context, groupGuid);
            if (!groupAccessCheck.Success)
            {
                return groupAccessCheck;
            }

            var policy = BlockListPolicyForGroup(groupGuid);
            if (policy?.BlockList == null)
            {
                return BlockListDoesNotExistForGroupError();
            }

            lock (policy.BlockList)
            {
                if (policy.BlockList.Any())
                {
                    var items = policy.BlockList.ToList();
                    items.ForEach(a => _logger.LogDeleteFromBlockList(_groups.GroupNameFromGuid(groupGuid), context.User, a.ItemName));
                    policy.BlockList.Clear();
                    SavePolicyChanges();

                    _handler.NotifyAllClients("REMOVEPOLICYITEM",
                        PolicyItemMessageBuilder.FormatRemovePolicyItemMessage(policy.PolicyName, items));
                }
            }

            _lessonsService.RemoveAllBlockListItems(groupGuid);

            return ApiResponse.Successful(new List<BlockedWebsite>());
        }

        private void LogSaveAndNotifyClientsOfBlockedWebsites(string user, string groupGuid, clsPolicy policy, List<clsBlockListItem> blockListItems)
        {
            foreach (var item in blockListItems)
            {
                _logger.LogAddToBlockList(_groups.GroupNameFromGuid(groupGuid), user, item.ItemName);
            }

            SavePolicyChanges();

            _handler.NotifyAllClients("ADDPOLICYITEM",
                PolicyItemMessageBuilder.FormatAddPolicyItemsMessage(policy.PolicyName, blockListItems));
        }

        private static bool BlockedWebsiteIsInvalid(BlockedWebsite blockedWebsite)
        {
            return blockedWebsite?.Item == null;
        }

        private static clsBlockListItem CreateBlockListItem(string user, BlockedWebsite blockedWebsite)
        {
            return new clsBlockListItem
            {
                BlockedURL = AnswerType.Yes,
                ItemName = blockedWebsite.Item,
                WhoAddedItem = user
            };
        }

        private ApiResponse GroupAccessPreCheck(RequestContext context, string groupGuid)
        {
            if (!_accessRights.CanAccessGroup(context.User, groupGuid))
            {
                return GroupDoesNotExistError();
            }

            if (!_accessRights.IsAccessRightAllowed(context.User, r => r.CanUseBlockList))
            {
                return InsufficientAccessRightsError();
            }

            return ApiResponse.Successful();
        }

        private clsPolicy BlockListPolicyForGroup(string groupGuid)
        {
            var groupName = _groups.GroupNameFromGuid(groupGuid);
            var policyName = $"<{groupName} Block List>";
            return _policies.FindPolicy(policyName);
        }

        private void SavePolicyChanges()
        {
            _policies.ChangesNeedSaving = true;
            _policies.SaveChanges();
        }

        private static ApiResponse InvalidBlockedWebsiteError()
        {
            return ApiResponse.Failure("Invalid blocked website", "ed-pro.errors.blocked-websites.invalid-website");
        }

        private static ApiResponse GroupDoesNotExistError()
        {
            return ApiResponse.Failure("Group does not exist", "ed-pro.errors.blocked-websites.group-does-not-exist");
        }

        private static ApiResponse InsufficientAccessRightsError()
        {
            return ApiResponse.Failure("Insufficient access rights", "ed-pro.errors.blocked-websites.insufficient-access-rights");
        }

        private static ApiResponse BlockListDoesNotExistForGroupError()
        {
            return ApiResponse.Failure("Block list does not exist for group", "ed-pro.errors.blocked-websites.list-does-not-exist");
        }

        private static ApiResponse ItemDoesNotExistError()
        {
            return ApiResponse.Failure("Item does not exist", "ed-pro.errors.blocked-websites.does-not-exist");
        }
    }
}
