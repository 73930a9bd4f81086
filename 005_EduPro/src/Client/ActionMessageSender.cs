/*
 * Adapts any delegate to IPipeMessageSender: SendMessage invokes the supplied function and returns
 * whatever it returns.
 */
using System;

namespace Client
{
    public class ActionMessageSender : IPipeMessageSender
    {
        private readonly Func<PipeMessage, bool> _sendAction;

        public ActionMessageSender(Func<PipeMessage, bool> sendAction)
        {
            _sendAction = sendAction;
        }

        public bool SendMessage(PipeMessage message)
        {
            return _sendAction.Invoke(message);
        }
    }

}
