/*
 * Lists the server's online clients as Client models. The query is lazy, so the client list is
 * read when the caller enumerates it rather than when GetClients returns.
 */
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using CyviVik;
using Web.Models;

namespace Web.Services
{
    public class ClientsService : IClientsService
    {
        public IEnumerable<Client> GetClients()
        {
            return TaltetraServerInstance.TaltetraServer.Clients.ClientList
                .Where(c => c.Status == StatusType.Online)
                .Select(c => new Client()
                {
                    Id = c.ID,
                    SessionId = c.SessionID,
                    UserName = c.UserName,
                    ComputerName = c.ComputerName
                });
        }
    }
}
