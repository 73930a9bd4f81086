/*
 * Exposes TCP message handlers keyed by command string.
 */
using System.Collections.Generic;
using Server.Services;

namespace Server
{
    public interface ITcpMessageHandlerProvider
    {
        IDictionary<string, MessageHandler> MessageHandlers { get; }
    }
}
