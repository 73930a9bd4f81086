/*
 * Supplies string message handlers keyed by name, each turning request text into reply text.
 */
using System;
using System.Collections.Generic;

namespace Server
{
    public interface IMessageHandlerProvider
    {
        IDictionary<string, Func<string, string>> GetMessageHandlers();
    }
}
