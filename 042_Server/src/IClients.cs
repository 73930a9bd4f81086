using System.Collections.Generic;
using ApplicationDataDLL;

namespace Server
{
    public interface IClients
    {
        IClient GetClientById(int clientId);
        IEnumerable<IClient> GetClients();
        int GetConnectedClientsCount();
        bool IsClientOnSpecifiedOS(int clientID, OperatingSystemType requestedOS);
    }
}
