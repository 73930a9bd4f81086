/*
 * Sends a remote logon request for one client as an ECHO console command through the message
 * handler. LogOn builds the payload first because both the full command text and the TheData field
 * embed it.
 */
using Server.Controllers;
using SharedDataModels.RemoteLogon;

namespace Server.Services
{
    public class LogOnService : ILogOnService
    {
        /// <summary>
        /// Separators in the command text: \x1 between header parts, \x2 before the payload and
        /// between its fields, and \x8 before the trailing false.
        /// </summary>
        private const string EchoDelimiter = "\x1";
        private const string MessageDelimiter = "\x2";
        private const string TimeoutDelimiter = "\x8";

        public LogOnService(IMessageHandler messageHandler)
        {
            MessageHandler = messageHandler;
        }

        private IMessageHandler MessageHandler { get; }

        public void LogOn(ClientDetails client, LogonParameters args)
        {
            var messagePayload = CreateMessagePayload(args);

            var echoMessage = CreateEchoMessage(client, messagePayload);

            var consoleMessage = CreateConsoleMessage(client, echoMessage, messagePayload);

            MessageHandler.ExecuteConsoleMessage(consoleMessage);
        }

        private static MessageParams CreateConsoleMessage(ClientDetails client, string completeMessage, string messagePayload)
        {
            return new MessageParams(id => null) {
                ClientSocketID = -1,
                ConfirmationID = -1,
                DataForServer = completeMessage,
                ReturnData = "",
                TheData = messagePayload + TimeoutDelimiter + "false",
                ThisCommandArgs = new[] {"ECHO", "", client.Id.ToString(), "LOGON", "manage/logon"}
            };
        }

        private static string CreateEchoMessage(ClientDetails client, string messagePayload)
        {
            // For client id 7 the text is ECHO\x1\x1 followed by 7, then
            // \x1LOGON\x1manage/logon\x2, the payload and \x8false; the empty part after ECHO
            // matches the empty second entry of ThisCommandArgs.
            return
                "ECHO" + EchoDelimiter +
                string.Format("{0}{1}", EchoDelimiter, client.Id) +
                  EchoDelimiter + "LOGON" + EchoDelimiter + "manage/logon" + MessageDelimiter +
                  messagePayload + TimeoutDelimiter + "false";
        }

        private static string CreateMessagePayload(LogonParameters args)
        {
            // The fields in order are domain, user name, password, the fixed value 500 and the
            // login type; a missing type is sent as WINDOWS.
            return $"{args.Domain}{MessageDelimiter}{args.Username}{MessageDelimiter}{args.Password}{MessageDelimiter}{500}{MessageDelimiter}{(args.LoginType).ToMessageString()}";
        }
    }
}
