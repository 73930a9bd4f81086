/*
 * Carries the fields of one client message plus a lookup delegate. Client is not stored but is
 * resolved by calling that delegate with ClientSocketID on each read.
 */
using Server.Services;
using System;

namespace Server.Controllers
{
    public class MessageParams
    {
        private readonly Func<int, IClient> _findClient;

        public MessageParams(Func<int, IClient> findClient)
        {
            _findClient = findClient;
        }
        public string DataForServer;
        public int ClientSocketID;
        public int ConfirmationID;
        public string TheData;
        public string[] ThisCommandArgs;
        public string ReturnData;
        /// <summary>
        /// Changing ClientSocketID gives a different client on the next read.
        /// </summary>
        public IClient Client => _findClient(ClientSocketID);
        public override string ToString()
            => $"{nameof(MessageParams)} - {nameof(ClientSocketID)}: {ClientSocketID}, {nameof(ThisCommandArgs)}: {ThisCommandArgs}";
    }

}
