using System.Collections.Generic;
using System.Linq;

namespace Server.Services
{
    public interface IClientsService
    {
        IEnumerable<IClient> GetClients(int[] clientds);
    }
}
