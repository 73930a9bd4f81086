/*
 * Maps groups and clients both ways: the clients of a group, the groups of a client by object or
 * id, and the clients of groups matching a predicate.
 */
using System;
using System.Collections.Generic;
using ApplicationDataDLL;
using Server.Services;

namespace Server.Controllers
{
    public interface IClientsInGroupsProvider
    {
        IEnumerable<IClient> GroupClients(clsGroup group);
        IEnumerable<clsGroup> ClientGroups(IClient client);
        IEnumerable<clsGroup> ClientGroups(int clientId);
        IEnumerable<IClient> GroupClientsWhere(Func<clsGroup, bool> predicate);
    }
}
