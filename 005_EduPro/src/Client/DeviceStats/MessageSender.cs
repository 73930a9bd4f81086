/*
 * Sends a command and its data as a single string through an injected send delegate, without
 * waiting for a reply.
 */
using System;

namespace Client.DeviceStats
{
    public class MessageSender : IMessageSender
    {
        private const bool DoWaitForReply = false ;
        private const int TimeToWait = 5;
        private const int IgnoreConfirmationCode = -1;
        private readonly Func<string, bool, int, int, string> _sendDataFunc;

        public MessageSender(Func<string, bool, int, int, string> sendDataFunc)
        {
            _sendDataFunc = sendDataFunc;
        }

        public void Send(string commandName, string data)
        {
            string formattedMessage = commandName + '\u0002'+ data;
            // The string the delegate returns is discarded.
            _sendDataFunc.Invoke(formattedMessage, DoWaitForReply, TimeToWait, IgnoreConfirmationCode);
        }
    }
}
