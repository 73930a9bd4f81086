using System.Collections.Generic;
using Web.Models;

namespace Web.Services
{
    public interface IClientsService
    {
        IEnumerable<Client> GetClients();
    }
}
