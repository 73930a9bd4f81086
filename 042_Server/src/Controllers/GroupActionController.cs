/*
 * Turns group-level lock-screen and internet requests into policy actions on a group. Each POST
 * endpoint logs the request and checks that the user has the matching feature for the settings'
 * default built-in group type. It then asks the action-policy service to enable or disable one of
 * two action types, and on a failed check it logs again and returns a feature-specific failure.
 * The internet endpoints are inverted: the tracked action is "internet disabled", so enabling
 * internet disables that action.
 */
using System.Reflection;
using ApplicationDataDLL.EdPro.Console;
using log4net;
using ApplicationDataDLL;
using ConnectionServiceClient;
using Server.Services;

namespace Server.Controllers
{
    public class GroupActionController
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// Enum names are computed once per controller instance because the policy service takes
        /// action types as strings.
        /// </summary>
        private readonly string _lockScreenActionType = PolicyActionType.LockScreen.ToString();
        private readonly string _disableInternetActionType = PolicyActionType.InternetDisabled.ToString();
        private readonly IAccessRightsService _accessRightsService;
        private readonly clsTaltetraSettings _settings;
        private readonly IActionPolicyItemService _actionPolicyItemService;

        public GroupActionController(IAccessRightsService accessRightsService, clsTaltetraSettings settings, IActionPolicyItemService actionPolicyItemService)
        {
            _actionPolicyItemService = actionPolicyItemService;
            _settings = settings;
            _accessRightsService = accessRightsService;
        }

        [ConnectionServicePost("group/lock")]
        public ApiResponse Lock(RequestContext context, string groupId)
        {
            Log.Info("Lock Group request on Group '" + groupId + "' by user '" + context.User + "'");
            if (IsAllowedToPerformGroupAction(FeatureName.LockScreens, context.User))
            {
                // Locking enables the lock-screen action for the group, and the service's response
                // is returned unchanged.
                return _actionPolicyItemService.EnablePolicyAction(context.User, groupId, _lockScreenActionType);
            }

            Log.Info("Lock Group request on Group '" + groupId + "' by user '" + context.User + " failed due to insufficient feature permissions'");
            return ApiResponse.Failure("You are not allowed access to the: Lock Screens feature", "ed-pro.errors.lock-screen.not-allowed-to-access");
        }

        [ConnectionServicePost("group/unlock")]
        public ApiResponse Unlock(RequestContext context, string groupId)
        {
            Log.Info("Unlock Group request on Group '" + groupId + "' by user '" + context.User + "'");
            if (IsAllowedToPerformGroupAction(FeatureName.LockScreens, context.User))
            {
                return _actionPolicyItemService.DisablePolicyAction(context.User, groupId, _lockScreenActionType);
            }

            Log.Info("Unlock Group request on Group '" + groupId + "' by user '" + context.User + " failed due to insufficient feature permissions'");
            return ApiResponse.Failure("You are not allowed access to the: Lock Screens feature", "ed-pro.errors.lock-screen.not-allowed-to-access");
        }

        [ConnectionServicePost("group/enableinternet")]
        public ApiResponse EnableInternet(RequestContext context, string groupId)
        {
            Log.Info("Enable Group Internet request on Group '" + groupId + "' by user '" + context.User + "'");
            if (IsAllowedToPerformGroupAction(FeatureName.EnableInternet, context.User))
            {
                // Enabling internet means removing the internet-disabled action, hence
                // DisablePolicyAction here and EnablePolicyAction in DisableInternet.
                return _actionPolicyItemService.DisablePolicyAction(context.User, groupId, _disableInternetActionType);
            }

            Log.Info("Enable Group Internet '" + groupId + "' by user '" + context.User + " failed due to insufficient feature permissions'");
            return ApiResponse.Failure("You are not allowed access to the: Enable Internet feature", "ed-pro.errors.enable-internet.not-allowed-to-access");
        }

        [ConnectionServicePost("group/disableinternet")]
        public ApiResponse DisableInternet(RequestContext context, string groupId)
        {
            Log.Info("Disable Group Internet request on Group '" + groupId + "' by user '" + context.User + "'");
            // This route uses its own feature flag, so a user may be allowed to disable internet
            // without being allowed to enable it, or the reverse.
            if (IsAllowedToPerformGroupAction(FeatureName.DisableInternet, context.User))
            {
                return _actionPolicyItemService.EnablePolicyAction(context.User, groupId, _disableInternetActionType);
            }
            
            Log.Info("Disable Group Internet '" + groupId + "' by user '" + context.User + " failed due to insufficient feature permissions'");
            return ApiResponse.Failure("You are not allowed access to the: Disable Internet feature", "ed-pro.errors.disable-internet.not-allowed-to-access");
        }
        
        [ConnectionServiceGet("group/actionspolicy")]
        public ApiResponse ActionsPolicy(RequestContext context, string groupId)
        {
            // Lists the actions currently enabled for the group; no feature check is made here,
            // and the user is only passed on to the service.
            return _actionPolicyItemService.RetrieveEnabledActionPolicies(context.User, groupId);
        }

        private bool IsAllowedToPerformGroupAction(FeatureName feature, string username)
        {
            // Only the Success flag of the feature check is used; any message it carries is
            // dropped in favour of the controller's own failure text.
            return _accessRightsService.IsFeatureAllowed(username, feature, _settings.DefaultBuiltInGroupType).Success;
        }
    }
}
