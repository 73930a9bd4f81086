/*
 * Registers command handlers, each tied to a client auth level, either as raw string arrays or as
 * MessageParams. It dispatches received raw data and console messages, sends a command to every
 * client, and exposes an announce event.
 */
using System;
using Server.Services;

namespace Server.Controllers
{
    public interface IMessageHandler
    {
        void RegisterClientMessageHandler(string command, ClientAuthLevel clientAuthLevel, Action<string[], string> handler);
        void RegisterClientMessageHandler(string command, ClientAuthLevel clientAuthLevel, Action<MessageParams> handler);
        void ExecuteConsoleMessage(MessageParams messageParams);
        void HandleReceivedData(string pDataForServer, int pClientSocketId = -1, int pConfirmationID = -1);

        void NotifyAllClients(string command, string data);

        event EventHandler OnAnnounce;
    }
}
