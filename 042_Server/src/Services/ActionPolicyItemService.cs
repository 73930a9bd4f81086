/*
 * Lets a web API caller enable, disable or list the action types on a group's action list. Each
 * request resolves the group by GUID through the groups store and checks the caller's access
 * through the access-rights service. If either step fails, the failure is logged and returned as
 * an ApiResponse. Reads query the policies store by a list name derived from the group name.
 * Changes are not applied here but sent as an ADDPOLICYITEM or REMOVEPOLICYITEM console message
 * through the message handler, carrying that list name and a small XML item.
 */
using ConnectionServiceClient;
using log4net;
using System.Reflection;
using System.Linq;
using Server.Controllers;
using System;
using System.Collections.Generic;
using System.Security;
using ApplicationDataDLL;
using Definitions;

namespace Server.Services
{
    public class ActionPolicyItemService : IActionPolicyItemService
    {
        private static readonly ILog Log =
            LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private readonly IMessageHandler _messageHandler;
        private readonly IAccessRightsService _access;
        private readonly IClsGroups _groups;
        private readonly IclsPolicies _policies;
        /// <summary>
        /// Shared prefix for both failure responses of RetrieveEnabledActionPolicies, so the logged
        /// and the returned messages start the same way.
        /// </summary>
        private const string ActionPolicyErrorPrefix = "Unable to retrieve group action policies";

        public ActionPolicyItemService(
            IMessageHandler messageHandler,
            IAccessRightsService accessRightsService,
            IClsGroups groups,
            IclsPolicies policies)
        {
            _policies = policies;
            _messageHandler = messageHandler;
            _access = accessRightsService;
            _groups = groups;
        }

        public ApiResponse EnablePolicyAction(string username, string groupId, string policyActionType)
        {
            return ChangeActionPolicyItemStatus(username, groupId, policyActionType, true);
        }

        public ApiResponse DisablePolicyAction(string username, string groupId, string policyActionType)
        {
            return ChangeActionPolicyItemStatus(username, groupId, policyActionType, false);
        }

        /// <summary>
        /// The group is looked up before the access check, so the access failure message can name
        /// the group rather than its GUID; an unknown GUID fails before access is checked at all.
        /// </summary>
        public ApiResponse RetrieveEnabledActionPolicies(string username, string groupId)
        {
            var group = _groups.GroupFromGuid(groupId);
            if (group == null)
            {
                return GroupNotFoundResponse(username, groupId, ActionPolicyErrorPrefix);
            }

            var groupName = group.GroupNameAndType.GroupName;
            if (!_access.CanAccessGroup(username, groupId))
            {
                return NoGroupAccessResponse(username, groupName, ActionPolicyErrorPrefix);
            }

            return EnabledActionPolicyItems(groupName);
        }

        private ApiResponse EnabledActionPolicyItems(string groupName)
        {
            var actionListName = BuildActionListName(groupName);
            // Passes -1 as the second argument to GetPolicyDetails, then projects the returned
            // ActionsList to action-type names, so the response data is a deferred LINQ sequence
            // of strings.
            var enabledActions = _policies.GetPolicyDetails(actionListName, -1).ActionsList
                    .Select(i => i.ActionType.ToString());

            return ApiResponse.Successful(enabledActions);
        }

        /// <summary>
        /// Access is checked with the raw GUID before the group is resolved, so for a caller
        /// without access the group lookup never runs and the failure message carries the GUID.
        /// </summary>
        private ApiResponse ChangeActionPolicyItemStatus(string username, string groupId, string policyActionType, bool enabled)
        {
            Log.Info($"ChangingPolicyItem request on Group '{groupId}' :'{policyActionType}' to '{enabled} by user '{username}'");

            if (!_access.CanAccessGroup(username, groupId))
            {
                return NoGroupAccessResponse(username, groupId, $"Unable to change policy item {policyActionType}");
            }

            return ChangePolicyActionItem(username, groupId, policyActionType, enabled);
        }

        private ApiResponse ChangePolicyActionItem(string username, string groupId, string policyActionType, bool enabled)
        {
            var group = _groups.GroupFromGuid(groupId);
            if (group == null)
            {
                return GroupNotFoundResponse(username, groupId, $"Unable to change policy item {policyActionType}");
            }

            // Groups of type SystemLogin, SystemUnknown or SystemStudent are refused here, so no
            // message is ever sent for them.
            if (IsBuiltInGroup(group))
            {
                return ApiResponse.Failure($"Unable to change policy item {policyActionType}: Cannot modify actions on built-in groups");
            }
            
            return SendPolicyItemRequest(policyActionType, enabled, group.GroupNameAndType.GroupName, username);
        }

        private static bool IsBuiltInGroup(clsGroup group)
        {
            var type = group.GroupNameAndType.GroupType;
            return type == GroupType.SystemLogin || type == GroupType.SystemUnknown || type == GroupType.SystemStudent;
        }

        private ApiResponse SendPolicyItemRequest(string policyActionType, bool enabled, string groupName, string username)
        {
            // True maps to ADDPOLICYITEM and false to REMOVEPOLICYITEM; the same header is also
            // the first entry of ThisCommandArgs.
            string messageHeader = enabled ? "ADDPOLICYITEM" : "REMOVEPOLICYITEM";
            // The acting user is sent with a "webapi:" prefix, e.g. username teacher1 becomes
            // webapi:teacher1.
            string userName = "webapi:" + username;
            string policyItemXmlString = BuildActionListItemXml(username, policyActionType);
            string actionListName = BuildActionListName(groupName);

            // The callback given to MessageParams returns null for any id, and both IDs are -1,
            // matching the two "-1" entries in ThisCommandArgs. TheData joins the action list name
            // and the item XML with a control character. DataForServer carries the same two
            // values, led by the header and the prefixed user name.
            var messageParams = new MessageParams((id) => null)
            {
                ClientSocketID = -1,
                ConfirmationID = -1,
                DataForServer = messageHeader + "" + userName + ((char)2).ToString() + ((char)2).ToString() + actionListName + ((char)2).ToString() + ((char)1).ToString() + policyItemXmlString,
                ReturnData = "",
                TheData = actionListName + ((char)2).ToString() + policyItemXmlString,
                ThisCommandArgs = new[] { messageHeader, "-1", "-1", userName }
            };

            _messageHandler.ExecuteConsoleMessage(messageParams);
            // Success is reported as soon as ExecuteConsoleMessage returns; nothing is read back
            // from messageParams.
            return ApiResponse.Successful(null);
        }

        private static string BuildActionListName(string groupName)
        {
            // Group "Year 7" gives "<Year 7 Action List>", the same name used both for reading the
            // list and for sending changes to it.
            return $"<{groupName} Action List>";
        }

        private static string BuildActionListItemXml(string username, string policyActionType)
        {
            // Both inserted values pass through SecurityElement.Escape, so characters such as < or
            // & in the user name or action type become XML entities and cannot break the document
            // structure. Both time fields are fixed at -1.
            return @"<?xml version=""1.0"" encoding=""utf-16""?><clsActionListItem xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema""><PerformActionAt>-1</PerformActionAt><PerformActionUntil>-1</PerformActionUntil><WhoAddedItem>" + SecurityElement.Escape(username) + "</WhoAddedItem><ActionType>" + SecurityElement.Escape(policyActionType) + "</ActionType></clsActionListItem>";
        }

        private static ApiResponse NoGroupAccessResponse(string username, string groupIdentifier, string errorMessagePrefix)
        {
            // Logged at Info level and returned as a failure response rather than thrown, so
            // callers get a message instead of an exception.
            Log.Info($"{errorMessagePrefix} 'Action on {groupIdentifier}' by user '{username} failed as user does not have access to group'");
            return ApiResponse.Failure($"{errorMessagePrefix}: You do not have access to this group");
        }

        private static ApiResponse GroupNotFoundResponse(string username, string groupIdentifier, string errorMessagePrefix)
        {
            Log.Info($"{errorMessagePrefix} 'Action on {groupIdentifier}' by user '{username} failed as group does not exist'");
            return ApiResponse.Failure($"{errorMessagePrefix}: Group does not exist");
        }
    }
}
