using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using Server;

namespace CyviVik
{
    /// <summary>The clients connected to the server.</summary>
    public class Clients : IClients
    {
        private readonly object _lock = new object();
        private readonly List<IClient> _clients = new List<IClient>();

        public List<IClient> ClientList
        {
            get { lock (_lock) return new List<IClient>(_clients); }
        }

        public void Add(IClient client)
        {
            lock (_lock) _clients.Add(client);
        }

        public void Remove(IClient client)
        {
            lock (_lock) _clients.Remove(client);
        }

        public IClient GetClientById(int clientId)
        {
            return ClientList.FirstOrDefault(c => c.ID == clientId);
        }

        public IEnumerable<IClient> GetClients()
        {
            return ClientList;
        }

        public int GetConnectedClientsCount()
        {
            return ClientList.Count(c => c.Status == StatusType.Online);
        }

        public bool IsClientOnSpecifiedOS(int clientID, OperatingSystemType requestedOS)
        {
            return GetClientById(clientID)?.OperatingSystem == requestedOS;
        }
    }
}
