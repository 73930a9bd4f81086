using System;
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using Server;
using Server.Controllers;

namespace CyviVik
{
    /// <summary>Which connected clients a group takes in: a member names the client's computer or its user.</summary>
    public class ClientsInGroupsProvider : IClientsInGroupsProvider
    {
        private readonly Clients _clients;
        private readonly clsGroups _groups;

        public ClientsInGroupsProvider(Clients clients, clsGroups groups)
        {
            _clients = clients;
            _groups = groups;
        }

        public IEnumerable<IClient> GroupClients(clsGroup group)
        {
            return _clients.ClientList.Where(c => IsMember(group, c));
        }

        public IEnumerable<clsGroup> ClientGroups(IClient client)
        {
            return _groups.Where(g => IsMember(g, client)).ToList();
        }

        public IEnumerable<clsGroup> ClientGroups(int clientId)
        {
            var client = _clients.GetClientById(clientId);
            return client == null ? Enumerable.Empty<clsGroup>() : ClientGroups(client);
        }

        public IEnumerable<IClient> GroupClientsWhere(Func<clsGroup, bool> predicate)
        {
            var groups = _groups.Where(predicate).ToList();
            return _clients.ClientList.Where(c => groups.Any(g => IsMember(g, c)));
        }

        private static bool IsMember(clsGroup group, IClient client)
        {
            return group.GroupMembers.Any(m =>
                m.MemberFilterType == FilterType.Computer_Name && string.Equals(m.MemberName, client.ComputerName, StringComparison.OrdinalIgnoreCase) ||
                m.MemberFilterType == FilterType.Username && string.Equals(m.MemberName, client.UserName, StringComparison.OrdinalIgnoreCase));
        }
    }
}
