/*
 * Records console actions on allow lists, block lists, their expiry times, lesson expiry and sent
 * messages by turning each one into a LOGCONSOLEACTION command for the message handler. Every
 * public method builds an action name and a details string and calls LogCloudAction.
 * LogCloudAction packs action, details, sender and recipient into one encoded field and sends it
 * with fixed ids of -1. The class holds no state beyond the handler, so calls can come in any
 * order.
 */
using System;
using System.Linq;
using GarneRo.Core.Extensions;
using Server.Controllers;
using Utilities;

namespace Server.Services
{
    public class CloudActionLoggerService : ICloudActionLoggerService
    {
        private readonly IMessageHandler _messageHandler;

        public CloudActionLoggerService(IMessageHandler messageHandler)
        {
            _messageHandler = messageHandler;
        }

        public void LogCloudSendMessageActions(ClientDetails[] clients, string message, string whoFrom)
        {
            // A null array logs nothing; otherwise one entry is logged per client, with the
            // client's User as recipient.
            if (clients != null)
            {
                clients.ForEach(client =>
                {
                    LogCloudSendMessageAction(message, whoFrom, client.User);
                });
            }
        }

        public void LogCloudSendMessageAction(string message, string whoFrom, string whoTo)
        {
            //remove line returns
            var messageSent = message?.Replace("\n", " ") ?? "";

            // A null message is logged with empty details rather than failing; only \n is
            // replaced, so the \r of a \r\n pair stays in the text.
            LogCloudAction("Message Sent", messageSent, whoFrom, whoTo);
        }

        public void LogOpenAllowList(string groupName, string user)
        {
            LogCloudAction("Open AllowList", "Group - " + groupName, user);
        }

        public void LogAddToAllowList(string groupName, string user, string item)
        {
            LogCloudAction("AllowList Policy Item Added", "Item - " + item +
                                                          " Added to policy list <" + groupName + " Allow List>", user);
        }

        public void LogDeleteFromAllowList(string groupName, string user, string item)
        {
            LogCloudAction("AllowList Policy Item Removed", "Item - " + item +
                                                            " Removed from policy list - <" + groupName + " Allow List>",
                user);
        }

        public void LogAddToBlockList(string groupName, string user, string item)
        {
            LogCloudAction("BlockList Policy Item Added", "Item - " + item +
                                                          " Added to policy list <" + groupName + " Block List>", user);
        }

        public void LogOpenBlockList(string groupName, string user)
        {
            LogCloudAction("Open BlockList", "Group - " + groupName, user);
        }

        public void LogDeleteFromBlockList(string groupName, string user, string item)
        {
            LogCloudAction("BlockList Policy Item Removed", "Item - " + item +
                                                            " Removed from policy list - <" + groupName + " Block List>",
                user);
        }

        public void LogGetAllowListExpiryTime(string groupName, string user)
        {
            LogCloudAction("Get AllowList Expiry", "Group - " + groupName, user);
        }

        public void LogSetAllowListExpiryTime(string groupName, string user, DateTime expiryTime)
        {
            // The expiry goes through DateTime's default formatting, so its text follows the
            // server's current culture.
            LogCloudAction("Set AllowList Expiry", $"Group - {groupName}, Expiry - {expiryTime}", user);
        }

        public void LogGetBlockListExpiryTime(string groupName, string user)
        {
            LogCloudAction("Get BlockList Expiry", "Group - " + groupName, user);
        }

        public void LogSetBlockListExpiryTime(string groupName, string user, DateTime expiryTime)
        {
            LogCloudAction("Set BlockList Expiry", $"Group - {groupName}, Expiry - {expiryTime}", user);
        }

        public void LogSetLessonExpiryTime(string groupName, string user, DateTime expiryTime)
        {
            LogCloudAction("Set Lesson Expiry", $"Group - {groupName}, Expiry - {expiryTime}", user);
        }

        /// <summary>
        /// The same -1 fills the socket and confirmation ids and every id position of the command,
        /// which keeps DataForServer and ThisCommandArgs in step.
        /// </summary>
        private const int MessageId = -1;
        private const int SessionId = -1;
        private const int TaltetraId = -1;

        /// <summary>
        /// The four fields are joined with \x4 before encoding, so with the default whoTo the last
        /// field is empty. For LogOpenAllowList with group G and user U the text is Open
        /// AllowList\x4Group - G\x4U\x4, and DataForServer becomes
        /// LOGCONSOLEACTION\x1-1\x1-1\x1-1\x2 followed by the encoded text.
        /// </summary>
        private void LogCloudAction(string action, string details, string whoFrom, string whoTo = "")
        {
            var message = Base64.Encode(action + "\x4" + details + "\x4" + whoFrom + "\x4" + whoTo); // encode to keep any \ slash as escape
            
            // TheData carries the encoded text alone, while DataForServer repeats it after the
            // \x1-separated command header and a \x2.
            _messageHandler.ExecuteConsoleMessage(new MessageParams(id => null) {
                ClientSocketID = MessageId,
                ConfirmationID = SessionId,
                DataForServer = $"LOGCONSOLEACTION\x1{MessageId}\x1{SessionId}\x1{TaltetraId}\x2{message}",
                ReturnData = "",
                TheData = message,
                ThisCommandArgs = new[] {"LOGCONSOLEACTION", $"{MessageId}", $"{SessionId}", $"{TaltetraId}"}
            });
        }
    }
}
