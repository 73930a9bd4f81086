/*
 * Exposes web API endpoints that let a signed-in caller lock or unlock screens, ban or restore
 * internet access, add clients to or remove them from named groups, open a URL on clients, send
 * messages and reset account passwords. Each endpoint logs the request and checks the caller's
 * feature access before doing anything. Group changes become group member records, which are
 * serialized to XML and sent as a console message through the message handler. The lock and ban
 * endpoints then copy the change into a lesson group when a group id is given. The
 * DefaultBuiltInGroupType setting decides whether members are named by computer or by user, and
 * which built-in group is used.
 */
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using ApplicationDataDLL.EdPro.Console;
using ConnectionServiceClient;
using GarneRo.Core.Extensions;
using log4net;
using Server.Services;

namespace Server.Controllers
{
    public class ManageController
    {
        private static readonly ILog Log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        private readonly IMessageHandler _messageHandler;
        private readonly TimeCalculator _timeCalculator;
        private readonly clsTaltetraSettings _settings;
        private readonly IAccessRightsService _access;
        private readonly ISendMessageService _sendMessageService;
        private readonly ICloudActionLoggerService _cloudActionLogger;
        private readonly clsGroups _groups;
        private readonly IADAccess _ADaccess;
        private readonly IClients _clients;
        private readonly ILessonsService _lessonsService;

        public ManageController(IMessageHandler messageHandler, TimeCalculator timeCalculator, clsTaltetraSettings settings, IAccessRightsService accessRightsService, ISendMessageService sendMessageService, ICloudActionLoggerService cloudActionLogger, clsGroups groups, IADAccess adAccess, IClients clients, ILessonsService lessonsService)
        {
            _messageHandler = messageHandler;
            _timeCalculator = timeCalculator;
            _settings = settings;
            _access = accessRightsService;
            _sendMessageService = sendMessageService;
            _cloudActionLogger = cloudActionLogger;
            _groups = groups;
            _ADaccess = adAccess;
            _clients = clients;
            _lessonsService = lessonsService;
        }

        /// <summary>
        /// Locks screens by adding the clients to the built-in screens-locked group.
        /// AddClientsToGroup always returns success, so the lesson group is updated whenever
        /// groupId is non-empty.
        /// </summary>
        [ConnectionServicePost("manage/lockscreen")]
        public ApiResponse Lockscreen(RequestContext context, ClientDetails[] clients, int timeoutMins, string reason, string groupId = "")
        {
            Log.InfoFormat(
                "Lockscreen: {0} TimeoutMins:{1} Reason: '{2}' GroupId: '{3}' [{4}]",
                clients.Length,
                timeoutMins,
                reason,
                groupId,
                string.Join(", ", clients));

            // The check is made against the specific clients, so a caller can be refused for one
            // target set and allowed for another.
            ApiResponse accessCheck = _access.CheckFeatureAccessForActiveClients(FeatureName.LockScreenContextMenu, context, clients, _settings.DefaultBuiltInGroupType);
            if (!accessCheck.Success)
            {
                return accessCheck;
            }

            // A timeoutMins of -1 is stored as -1 rather than being added to the current time (see
            // GetMembersToAddToGroup).
            ApiResponse result = AddClientsToGroup(context, GetScreensLockedGroupName(), clients, timeoutMins, reason);

            if (result.Success && !string.IsNullOrEmpty(groupId))
            {
                _lessonsService.AddClientsToGroup(groupId, GetScreensLockedGroupId(), clients);
            }

            return result;
        }

        /// <summary>
        /// Reverses Lockscreen: it removes the clients from the same built-in group and, if a
        /// lesson group id is given, from that lesson's copy of the group.
        /// </summary>
        [ConnectionServicePost("manage/unlockscreen")]
        public ApiResponse Unlockscreen(RequestContext context, ClientDetails[] clients, string groupId = "")
        {
            Log.InfoFormat("Unlockscreen: {0} GroupId: '{1}' [{2}]", clients.Length, groupId, string.Join(", ", clients));

            ApiResponse accessCheck = _access.CheckFeatureAccessForActiveClients(FeatureName.LockScreenContextMenu, context, clients, _settings.DefaultBuiltInGroupType);
            if (!accessCheck.Success)
            {
                return accessCheck;
            }

            ApiResponse result = RemoveClientsFromGroup(context, GetScreensLockedGroupName(), clients);

            if (result.Success && !string.IsNullOrEmpty(groupId))
            {
                _lessonsService.RemoveClientsFromGroup(groupId, GetScreensLockedGroupId(), clients);
            }

            return result;
        }

        /// <summary>
        /// Uses the same steps as Lockscreen but checks the internet-ban feature and targets the
        /// internet-banned group and id.
        /// </summary>
        [ConnectionServicePost("manage/disable-internet")]
        public ApiResponse DisableInternet(RequestContext context, ClientDetails[] clients, int timeoutMins, string reason, string groupId = "")
        {
            Log.InfoFormat(
                "DisableInternet: {0} TimeoutMins:{1} Reason: '{2}' GroupId: '{3}' [{4}]",
                clients.Length,
                timeoutMins,
                reason,
                groupId,
                string.Join(", ", clients));

            ApiResponse accessCheck = _access.CheckFeatureAccessForActiveClients(FeatureName.InternetBanFromContextMenu, context, clients, _settings.DefaultBuiltInGroupType);
            if (!accessCheck.Success)
            {
                return accessCheck;
            }

            ApiResponse result = AddClientsToGroup(context, GetInternetBannedGroupName(), clients, timeoutMins, reason);

            if (result.Success && !string.IsNullOrEmpty(groupId))
            {
                _lessonsService.AddClientsToGroup(groupId, GetInternetBannedGroupId(), clients);
            }

            return result;
        }

        [ConnectionServicePost("manage/enable-internet")]
        public ApiResponse EnableInternet(RequestContext context, ClientDetails[] clients, string groupId = "")
        {
            Log.InfoFormat("Enable Internet: {0} GroupId: '{1}' [{2}]", clients.Length, groupId, string.Join(", ", clients));

            ApiResponse accessCheck = _access.CheckFeatureAccessForActiveClients(FeatureName.InternetBanFromContextMenu, context, clients, _settings.DefaultBuiltInGroupType);
            if (!accessCheck.Success)
            {
                return accessCheck;
            }

            ApiResponse result = RemoveClientsFromGroup(context, GetInternetBannedGroupName(), clients);

            if (result.Success && !string.IsNullOrEmpty(groupId))
            {
                _lessonsService.RemoveClientsFromGroup(groupId, GetInternetBannedGroupId(), clients);
            }

            return result;
        }

        /// <summary>
        /// Adds clients to any group named by the caller, with no lesson-group step. The same
        /// feature guards both this endpoint and RemoveFromGroup.
        /// </summary>
        [ConnectionServicePost("manage/addtogroup")]
        public ApiResponse AddToGroup(RequestContext context, string groupname, ClientDetails[] clients, int timeoutMins, string reason)
        {
            Log.InfoFormat(
                "AddToGroup: {0} TimeoutMins:{1} Reason: '{2}' [{3}]",
                groupname,
                timeoutMins,
                reason,
                string.Join(", ", clients));

            ApiResponse accessCheck = _access.CheckFeatureAccessForActiveClients(FeatureName.AddToGroupContextMenu, context, clients, _settings.DefaultBuiltInGroupType);

            return !accessCheck.Success
                ? accessCheck
                : AddClientsToGroup(context, groupname, clients, timeoutMins, reason);
        }

        [ConnectionServicePost("manage/removefromgroup")]
        public ApiResponse RemoveFromGroup(RequestContext context, string groupname, ClientDetails[] clients)
        {
            Log.InfoFormat("RemoveFromGroup: {0} [{1}]", groupname, string.Join(", ", clients));

            ApiResponse accessCheck = _access.CheckFeatureAccessForActiveClients(FeatureName.AddToGroupContextMenu, context, clients, _settings.DefaultBuiltInGroupType);

            return !accessCheck.Success
                ? accessCheck
                : RemoveClientsFromGroup(context, groupname, clients);
        }

        /// <summary>
        /// Sends one OPENFILE console command that names every target client, rather than one
        /// command per client.
        /// </summary>
        [ConnectionServicePost("manage/openurl")]
        public ApiResponse OpenUrl(RequestContext context, string browser, string url, ClientDetails[] clients)
        {
            Log.InfoFormat("OpenUrl: {0}: {1} [{2}]", browser, url, string.Join(", ", clients));

            ApiResponse accessCheck = _access.CheckFeatureAccessForActiveClients(FeatureName.AdHocContextMenu, context, clients, _settings.DefaultBuiltInGroupType);
            if (!accessCheck.Success)
            {
                return accessCheck;
            }

            // Joins the client ids with commas, for example ids 4 and 9 give "4,9", and this list
            // is placed in the command arguments.
            string clientIdList = string.Join(",", clients.Select(c => string.Format("{0}", c.Id)));
            _messageHandler.ExecuteConsoleMessage(BuildOpenUrlCommand(context, browser, url, clientIdList));
            return ApiResponse.Successful("OK");
        }

        /// <summary>
        /// Targets every active client in the groups this user may see, then runs the same
        /// message-text and feature checks as SendMessage.
        /// </summary>
        [ConnectionServicePost("manage/sendmessagetoallclients")]
        public ApiResponse SendMessageToAllClients(RequestContext context, string font, string sender, string message)
        {
            // Groups are reduced to their GUIDs because GetActiveClientDetailsFromGroups takes
            // group identifiers, not group objects.
            string[] visibleGroups = _access.GetVisibleGroups(context.User, _groups.CopyOfGroupList).Select(g => g.GroupNameAndType.GroupGUID).ToArray();
            ClientDetails[] clients = _access.GetActiveClientDetailsFromGroups(visibleGroups);

            Log.Info($"SendMessageToGroup: From: '{context.User}' as '{sender}' to all visible clients ({clients.Length})");

            return SendMessageImpl(context, clients, font, sender, message);
        }

        [ConnectionServicePost("manage/sendmessage")]
        public ApiResponse SendMessage(RequestContext context, ClientDetails[] clients, string font, string sender, string message)
        {
            // Only an explicit client list is rejected when empty; the send-to-all path does not
            // go through this check.
            if (clients.IsNullOrEmpty())
            {
                return ApiResponse.Failure("Must provide clients", "ed-pro.errors.send-message.must-provide-clients");
            }

            Log.Info($"SendMessage: From: '{context.User}' as '{sender}' to clients: [{string.Join(", ", clients)}]");

            return SendMessageImpl(context, clients, font, sender, message);
        }

        /// <summary>
        /// The message text is checked before feature access, so a blank message fails with the
        /// must-provide-message error whatever the caller's rights.
        /// </summary>
        private ApiResponse SendMessageImpl(RequestContext context, ClientDetails[] clients, string font, string sender, string message)
        {
            if (string.IsNullOrWhiteSpace(message))
            {
                return ApiResponse.Failure("Must provide message", "ed-pro.errors.send-message.must-provide-message");
            }

            ApiResponse accessCheck = _access.CheckFeatureAccessForActiveClients(FeatureName.SendMessages, context, clients, _settings.DefaultBuiltInGroupType);
            if (!accessCheck.Success)
            {
                return accessCheck;
            }

            // The send runs on a background task, and "OK" is returned without waiting for it to
            // finish.
            ExecuteSendMessage(context, clients, font, sender, message);
            return ApiResponse.Successful("OK");
        }

        /// <summary>
        /// Runs in order on a thread-pool task: build the RTF text, deliver it to the clients, then
        /// record the action against the requesting user.
        /// </summary>
        private System.Threading.Tasks.Task ExecuteSendMessage(RequestContext context, ClientDetails[] clients, string font, string sender, string message)
        {
            return System.Threading.Tasks.Task.Run(() =>
            {
                // A null or whitespace font falls back to "Segoe UI".
                string lessonFont = string.IsNullOrWhiteSpace(font) ? "Segoe UI" : font;
                string rtfMessage = _sendMessageService.BuildRtfMessage(lessonFont, sender, message);
                _sendMessageService.SendMessageToClients(clients, rtfMessage);
                _cloudActionLogger.LogCloudSendMessageActions(clients, message, context.User);
            });
        }

        [ConnectionServicePost("manage/resetpassword")]
        public ApiResponse ResetPassword(RequestContext context, List<string> usernames, string newPassword, bool changeOnNextLogin)
        {
            // Null usernames are logged as a count of 0 and an empty list, so logging cannot throw
            // before the empty check below.
            Log.InfoFormat("ResetPassword: {0} Users: [{1}], ChangeOnNextLogin:{2}", usernames?.Count ?? 0, string.Join(",", usernames ?? new List<string>()), changeOnNextLogin);

            if (usernames.IsNullOrEmpty())
            {
                return ApiResponse.Failure("No users were specified in the request", "ed-pro.errors.reset-password.no-users-selected");
            }

            // Password reset is checked against the user's feature rights alone, because no
            // clients are involved.
            ApiResponse featureEnabled = _access.IsFeatureAllowed(context.User,  FeatureName.ResetUserPassword, _settings.DefaultBuiltInGroupType);
            if (!featureEnabled.Success)
            {
                return featureEnabled;
            }

            // The response data maps each username to the string returned by the directory call,
            // so each user gets their own result.
            return ApiResponse.Successful(GetChangePasswordResultsForUsers(usernames, newPassword, changeOnNextLogin));
        }

        private Dictionary<string, string> GetChangePasswordResultsForUsers(IEnumerable<string> usernames, string newPassword, bool changeOnNextLogin)
        {
            var result = new Dictionary<string, string>();

            foreach (string username in usernames)
            {
                // The indexer overwrites on a repeated username, so a name listed twice runs the
                // change twice and keeps only the last result.
                result[username] = _ADaccess.ChangeUserAccountPassword(username, newPassword, changeOnNextLogin);
            }

            return result;
        }

        /// <summary>
        /// Builds the payload as fields separated by '\b'. For a browser B and URL U it gives
        /// "B\bU\b\b". "Default" gives just "U\b", and "InternetExplorer" swaps in "iexplore" to
        /// give "iexplore\bU\b\b".
        /// </summary>
        private static MessageParams BuildOpenUrlCommand(RequestContext context, string browser, string url, string clientList)
        {
            string d = browser + '\b' + url + '\b' + '\b';
            if (browser == "Default")
            {
                d = url + '\b';
            }
            else if (browser == "InternetExplorer")
            {
                d = "iexplore" + '\b' + url + '\b' + '\b';
            }

            return new MessageParams(id => null)
            {
                TheData = d,
                ThisCommandArgs = new string[5]
                {
                    "ECHO",
                    "",
                    clientList,
                    "OPENFILE",
                    "webapi:" + context.User
                },
                DataForServer = "ECHO" + '\u0001' + '\u0001' + clientList + '\u0001' + "OPENFILE" + '\u0001' + "webapi:" + context.User + '\u0002' + d,
            };
        }

        /// <summary>
        /// Serializes the member records and sends an ADDGROUPMEMBERS command. It always returns
        /// success, because the command is only handed to the message handler here.
        /// </summary>
        private ApiResponse AddClientsToGroup(RequestContext context, string groupname, ClientDetails[] clients, int timeoutMins, string reason)
        {
            var addMembers = GetMembersToAddToGroup(clients, timeoutMins, reason);

            // The "webapi:" prefix on the user name is the same tag that BuildOpenUrlCommand
            // writes.
            string requestingUser = GetRequestingUser(context);

            SendGroupCommand(
                "ADDGROUPMEMBERS",
                requestingUser,
                groupname,
                addMembers
            );

            return ApiResponse.Successful(null);
        }

        /// <summary>
        /// Same as AddClientsToGroup, but the members carry only a name and filter type and the
        /// command is REMOVEGROUPMEMBERS.
        /// </summary>
        private ApiResponse RemoveClientsFromGroup(RequestContext context, string groupname, ClientDetails[] clients)
        {
            var removeMembers = GetMembersToRemoveFromGroup(clients);

            string requestingUser = GetRequestingUser(context);

            SendGroupCommand(
                "REMOVEGROUPMEMBERS",
                requestingUser,
                groupname,
                removeMembers
            );

            return ApiResponse.Successful(null);
        }

        private static string GetRequestingUser(RequestContext context)
        {
            return "webapi:" + context.User;
        }

        /// <summary>
        /// Both add and remove go through this method, so the wire format for group changes is kept
        /// in one place.
        /// </summary>
        private void SendGroupCommand(string command, string requestingUser, string groupName, IEnumerable<clsGroup.clsGroupMember> members)
        {
            // The XML is written without indentation or newline handling, which keeps the payload
            // on one line inside the separated string.
            string data = MessageSerializer.XmlSerialize(members);

            _messageHandler.ExecuteConsoleMessage(new MessageParams(id => null)
            {
                ClientSocketID = -1,
                ConfirmationID = -1,
                DataForServer = command + "\u0001-1\u0001-1\u0001" + requestingUser + '\u0002' + groupName + '\u0001' + data,
                ReturnData = "",
                TheData = groupName + '\u0001' + data,
                ThisCommandArgs = new string[4]
                {
                    command,
                     "-1",
                     "-1",
                    requestingUser,
                }
            });
        }

        /// <summary>
        /// Each client becomes one member record that carries the reason and an expiry time.
        /// </summary>
        private List<clsGroup.clsGroupMember> GetMembersToAddToGroup(ClientDetails[] clients, int timeoutMins, string reason)
        {
            return clients.Select(c =>
            {
                // The expiry is worked out inside the lambda for each client. For 30 minutes and a
                // current value of M, the result is M+30. -1 passes through unchanged.
                int timeout = timeoutMins == -1 ? -1 : _timeCalculator.MinutesSinceEpoch() + timeoutMins;
                return new clsGroup.clsGroupMember
                {
                    MemberName = GetMemberName(c),
                    MemberFilterType = GetMemberFilterType(),
                    MemberRemoveAtTime = timeout,
                    MemberWhyAdded = reason
                };
            }).ToList();
        }

        private List<clsGroup.clsGroupMember> GetMembersToRemoveFromGroup(ClientDetails[] clients)
        {
            return clients.Select(c => new clsGroup.clsGroupMember
            {
                MemberName = GetMemberName(c),
                MemberFilterType = GetMemberFilterType()
            }).ToList();
        }

        /// <summary>
        /// Computer-type settings give computer members, and any other group type gives user
        /// members. This matches GetMemberName.
        /// </summary>
        private FilterType GetMemberFilterType()
        {
            return _settings.DefaultBuiltInGroupType == Definitions.GroupType.Computer
                ? FilterType.ftCOMPUTER
                : FilterType.ftUSER;
        }

        /// <summary>
        /// The client is looked up by id so that the member name comes from the live client record,
        /// not from the request data.
        /// </summary>
        private string GetMemberName(ClientDetails clientDetails)
        {
            IClient client = _clients.GetClientById(clientDetails.Id);
            return _settings.DefaultBuiltInGroupType == Definitions.GroupType.Computer
                ? client.ComputerName
                : client.UserName;
        }

        /// <summary>
        /// The group names below, and the ids in the last two methods, have a "(COMPUTER)" or
        /// COMPUTER variant for computer-type settings and a plain form otherwise.
        /// </summary>
        private string GetScreensLockedGroupName()
        {
            return _settings.DefaultBuiltInGroupType == Definitions.GroupType.Computer
                ? "Screens Locked (COMPUTER)"
                : "Screens Locked";
        }

        private string GetInternetBannedGroupName()
        {
            return _settings.DefaultBuiltInGroupType == Definitions.GroupType.Computer
                ? "Internet Banned (COMPUTER)"
                : "Internet Banned";
        }

        private string GetScreensLockedGroupId()
        {
            return _settings.DefaultBuiltInGroupType == Definitions.GroupType.Computer
                ? "SCREENSLOCKEDCOMPUTER"
                : "SCREENSLOCKED";
        }

        private string GetInternetBannedGroupId()
        {
            return _settings.DefaultBuiltInGroupType == Definitions.GroupType.Computer
                ? "INTERNETBANNEDCOMPUTER"
                : "INTERNETBANNED";
        }
    }
}
