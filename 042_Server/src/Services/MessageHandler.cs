/*
 * Pairs a handler, called with the sender's key and the message data, with an auth level.
 */
using System;

namespace Server.Services
{
    public class MessageHandler
    {
        public Action<ClientKey, string> Handler { get; set; }
        public ClientAuthLevel AuthLevel { get; set; }
    }
}
