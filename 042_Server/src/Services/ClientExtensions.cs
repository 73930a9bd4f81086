/*
 * Converts server-side IClient objects into two outgoing shapes. ClientDetails holds only id,
 * computer and user. ClientData adds the full name and turns status, version and operating system
 * into strings.
 */
using Server.Controllers;
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using IClient = Server.IClient;

namespace Server.Services
{
    public static class ClientExtensions
    {
        public static IEnumerable<ClientDetails> ToClientDetails(this IEnumerable<IClient> clients)
        {
            return clients.Select(c => c.ToClientDetails());
        }

        public static ClientDetails ToClientDetails(this IClient client)
        {
            return new ClientDetails
            {
                Computer = client.ComputerName, 
                User = client.UserName, 
                Id = client.ID
            };
        }

        public static ClientData ToClientData(this IClient client)
        {
            return new ClientData
            {
                Id = client.ID,
                User = client.UserName,
                UserFullName = client.UserFullName,
                Computer = client.ComputerName,
                Status =  client.Status.ToString(),
                Version = client.ClientVersionAsString,
                OperatingSystem = ParseOperatingSystemName(client.OperatingSystem)
            };
        }

        /// <summary>
        /// Uses the enum member name with underscores turned into spaces; for example, a member
        /// named A_B becomes "A B".
        /// </summary>
        private static string ParseOperatingSystemName(OperatingSystemType operatingSystem)
        {
            return operatingSystem.ToString().Replace("_", " ");
        }
    }
}
