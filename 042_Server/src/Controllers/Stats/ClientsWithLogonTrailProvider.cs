/*
 * Lists the clients a user may access, each wrapped with its last in-use time, and decides from
 * these whether a client has gone unused since a given time. ClientWithLogonTrail passes through
 * the wrapped client's live fields, and the extension methods combine logon state, last contact
 * and last in-use time.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Server.Services;

namespace Server.Controllers.Stats
{
    public class ClientsWithLogonTrailProvider : IClientsWithLogonTrailProvider
    {
        private readonly IAccessRightsService _accessRightsService;
        private readonly IDeviceLastInUseProvider _deviceLastInUseProvider;

        public ClientsWithLogonTrailProvider(IAccessRightsService accessRightsService,
            IDeviceLastInUseProvider deviceLastInUseProvider)
        {
            _accessRightsService = accessRightsService;
            _deviceLastInUseProvider = deviceLastInUseProvider;
        }

        public IEnumerable<ClientWithLogonTrail> GetClients(string user, DateTime start)
        {
            // The Select is lazy, so the last-in-use lookup runs for each client every time the
            // result is enumerated.
            return _accessRightsService.GetUserAccessibleClients(user).Select(
                c => new ClientWithLogonTrail(c)
                {
                    LastInUseUtc = _deviceLastInUseProvider.GetLastInUseTime(start, c.ID),
                });
        }
    }

    public class ClientWithLogonTrail
    {
        private readonly IClient _wrappedClient;

        public ClientWithLogonTrail(IClient wrappedClient)
        {
            _wrappedClient = wrappedClient;
        }

        public DateTime LastCommunicatedAtUtc => _wrappedClient.LastCommunicatedAtUtc;

        public string UserName => _wrappedClient.UserName;

        public int ID => _wrappedClient.ID;

        public DateTime LastInUseUtc { get; set; }

        public ApplicationDataDLL.StatusType Status => _wrappedClient.Status;
    }

    public static class ClientWithLogonTrailExtensions
    {
        /// <summary>
        /// True when no user is logged on now, the client has been heard from on or after start,
        /// and its last in-use date is on or before start.
        /// </summary>
        public static bool ClientNotInUseSince(this ClientWithLogonTrail client, DateTime start)
        {
            return !client.LoggedOn() && client.CommunicatedSince(start) && client.NotLoggedOnSince(start);
        }

        private static bool LoggedOn(this ClientWithLogonTrail client)
        {
            // A named user on a client that is not Online counts as not logged on.
            return client.UserName != "No User Logged On" && client.Status == ApplicationDataDLL.StatusType.Online;
        }

        private static bool CommunicatedSince(this ClientWithLogonTrail client, DateTime startOfDateRange)
        {
            // Date drops the time of day, so only a start at midnight lets a contact on the start
            // day count; with a start of 14:00, a contact at 15:00 that same day fails this test.
            return client.LastCommunicatedAtUtc.Date >= startOfDateRange;
        }

        private static bool NotLoggedOnSince(this ClientWithLogonTrail client, DateTime startOfDateRange)
        {
            // A client with no logon found carries DateTime.MinValue here, so it always passes
            // this test.
            return client.LastInUseUtc.Date <= startOfDateRange;
        }
    }
}
