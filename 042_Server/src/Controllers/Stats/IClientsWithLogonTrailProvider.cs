/*
 * Lists clients with a user's logon trail since a start time.
 */
using System;
using System.Collections.Generic;

namespace Server.Controllers.Stats
{
    public interface IClientsWithLogonTrailProvider
    {
        IEnumerable<ClientWithLogonTrail> GetClients(string user, DateTime start);
    }
}
