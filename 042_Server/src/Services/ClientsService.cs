/*
 * Looks up clients by id in the injected client store.
 */
using System.Collections.Generic;
using System.Linq;

namespace Server.Services
{
    public class ClientsService : IClientsService
    {
        private readonly IClients _clientStore;

        public ClientsService(IClients clientStore)
        {
            _clientStore = clientStore;
        }

        public IEnumerable<IClient> GetClients(int[] clientds)
        {
            // Select is deferred, so each lookup runs only when the result is enumerated and runs
            // again on every enumeration; a null array throws.
            return clientds.Select(c => _clientStore.GetClientById(c));
        }
    }
}
