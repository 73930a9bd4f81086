/*
 * A decorator that drops messages whose text starts with a blacklisted command, returning false,
 * and forwards everything else to the wrapped sender.
 */
using System.Collections.Generic;
using System.Linq;

namespace Client
{
    public class BatchMessageFilter : IPipeMessageSender
    {
        private readonly IPipeMessageSender _pipeMessageSender;

        private readonly List<string> _blacklistedCommands = new List<string> { "DESKTOPSEND" };

        public BatchMessageFilter(IPipeMessageSender pipeMessageSender)
        {
            _pipeMessageSender = pipeMessageSender;
        }

        public bool SendMessage(PipeMessage message)
        {
            return !MessageIsBlacklisted(message) && _pipeMessageSender.SendMessage(message);
        }

        private bool MessageIsBlacklisted(PipeMessage message)
        {
            // StartsWith is a prefix test, so "DESKTOPSENDSTOP" is blocked as well as
            // "DESKTOPSEND".
            return _blacklistedCommands.Any(b => message.Message.StartsWith(b));
        }
    }
}
