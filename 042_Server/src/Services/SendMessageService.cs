/*
 * Formats chat messages as RTF and delivers them to chosen clients as console ECHO commands.
 * BuildRtfMessage prepends a From header and converts the text to RTF. SendMessageToClients
 * converts that RTF to HTML once, then sends the HTML to Chrome OS clients and the RTF to all
 * others.
 */
using ApplicationDataDLL;
using Server.Controllers;

namespace Server.Services
{
    public class SendMessageService : ISendMessageService
    {
        private readonly IMessageHandler _messageHandler;
        private readonly IClients _clientManager;
        private readonly IRichTextConverter _richTextConverter;
        private const bool NoTimeout = false;

        public SendMessageService(IMessageHandler messageHandler, IClients clientManager, IRichTextConverter richTextConverter)
        {
            _messageHandler = messageHandler;
            _clientManager = clientManager;
            _richTextConverter = richTextConverter;
        }

        public string BuildRtfMessage(string font, string sender, string message)
        {
            return _richTextConverter.StringToRichText(font: font, message: FormatMessage(sender: sender, message: message));
        }

        public void SendMessageToClients(ClientDetails[] clientDetails, string rtfMessage)
        {
            var html = _richTextConverter.RichTextToHtml(rtfMessage);
            foreach (var client in clientDetails)
            {
                var chatMessageFormat = _clientManager.IsClientOnSpecifiedOS(clientID: client.Id, requestedOS: OperatingSystemType.Chrome)
                    ? html
                    : rtfMessage;
                SendMessageToClient(client, chatMessageFormat);
            }
        }

        private void SendMessageToClient(ClientDetails client, string message)
        {
            _messageHandler.ExecuteConsoleMessage(new MessageParams(_ => null)
            {
                ClientSocketID = -1,
                ConfirmationID = -1,
                DataForServer = $"ECHO\u0001\u0001{client.Id}\u0001SENDMESSAGE\u0001-1\u0002{message}\u0008{NoTimeout}",
                ReturnData = "",
                TheData = message + $"\u0008{NoTimeout}",
                ThisCommandArgs = new[] { "ECHO", "", client.Id.ToString(), "SENDMESSAGE", "webapi:SendMessageFromTeacherConsole" },
            });
        }

        private static string FormatMessage(string sender, string message)
        {
            // Sender "Teacher" and message "Hi" give "\nFrom: Teacher\n\nHi\n\n".
            return "\nFrom: " + sender + "\n\n" + message + "\n\n";
        }
    }
}
