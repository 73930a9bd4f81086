using System;
using System.Collections.Concurrent;
using System.Reflection;
using log4net;
using Server;
using Server.Controllers;
using Server.Services;

namespace CyviVik
{
    /// <summary>
    /// The server's dispatch: a message "COMMAND\x01arg\x01arg\x02data" from a client or a console goes to the
    /// handler registered under its command name; an answer a handler gives goes back to the sender under that name.
    /// </summary>
    public class ServerMessageHandler : IMessageHandler
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private const char ArgTag = (char)1;
        private const char DataTag = (char)2;

        private readonly Clients _clients;
        private readonly ConcurrentDictionary<string, Action<MessageParams>> _handlers = new ConcurrentDictionary<string, Action<MessageParams>>();

        public ServerMessageHandler(Clients clients)
        {
            _clients = clients;
        }

        public event EventHandler OnAnnounce;

        public void RegisterClientMessageHandler(string command, ClientAuthLevel clientAuthLevel, Action<string[], string> handler)
        {
            RegisterClientMessageHandler(command, clientAuthLevel, p => handler(p.ThisCommandArgs, p.TheData));
        }

        public void RegisterClientMessageHandler(string command, ClientAuthLevel clientAuthLevel, Action<MessageParams> handler)
        {
            _handlers[command] = handler;
        }

        public void Register(IMessageHandlerProvider provider)
        {
            foreach (var handler in provider.GetMessageHandlers())
            {
                var function = handler.Value;
                RegisterClientMessageHandler(handler.Key, ClientAuthLevel.Console, p => p.ReturnData = function(p.TheData));
            }
        }

        public void Register(ITcpMessageHandlerProvider provider)
        {
            foreach (var handler in provider.MessageHandlers)
            {
                var messageHandler = handler.Value;
                RegisterClientMessageHandler(handler.Key, messageHandler.AuthLevel,
                    p => messageHandler.Handler(new ClientKey(p.ClientSocketID, p.Client?.SessionID ?? -1), p.TheData));
            }
        }

        public void ExecuteConsoleMessage(MessageParams messageParams)
        {
            var command = messageParams.ThisCommandArgs[0];
            if (_handlers.TryGetValue(command, out var handler))
                handler(messageParams);
            else
                Log.WarnFormat("No handler for message {0}", command);
        }

        /// <summary>Runs a console command "COMMAND\x02data" (as a settings profile names it) and gives its answer.</summary>
        public string ExecuteConsoleCommand(string command)
        {
            var messageParams = Parse(command, -1, -1);
            ExecuteConsoleMessage(messageParams);
            return messageParams.ReturnData;
        }

        public void HandleReceivedData(string pDataForServer, int pClientSocketId = -1, int pConfirmationID = -1)
        {
            var messageParams = Parse(pDataForServer, pClientSocketId, pConfirmationID);
            ExecuteConsoleMessage(messageParams);
            if (!string.IsNullOrEmpty(messageParams.ReturnData))
                messageParams.Client?.SendMessageToClient(messageParams.ThisCommandArgs[0], messageParams.ReturnData);
        }

        private MessageParams Parse(string message, int clientSocketId, int confirmationId)
        {
            var dataStart = message.IndexOf(DataTag);
            var header = dataStart < 0 ? message : message.Substring(0, dataStart);
            return new MessageParams(_clients.GetClientById)
            {
                DataForServer = message,
                ClientSocketID = clientSocketId,
                ConfirmationID = confirmationId,
                TheData = dataStart < 0 ? "" : message.Substring(dataStart + 1),
                ThisCommandArgs = header.Split(ArgTag),
                ReturnData = ""
            };
        }

        public void NotifyAllClients(string command, string data)
        {
            foreach (var client in _clients.ClientList)
                client.SendMessageToClient(command, data);
        }
    }
}
