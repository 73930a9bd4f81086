/*
 * Counts known clients by operating system and by client version, for all clients or connected
 * ones only. It serves four authorised GET endpoints that require the multiple-users permission.
 * Operating system counts start from a table holding every OperatingSystemType name at zero.
 * Version counts list only the versions actually seen.
 */
using ApplicationDataDLL;
using ConnectionServiceClient;
using GarneRo.Core.Extensions;
using Server.Services;
using System.Collections.Generic;
using System.Linq;
using SharedDataModels;
using ApiResponse = SharedDataModels.ApiResponse;

namespace Server.Controllers.Stats
{
    public class ClientStatsController
    {
        private IClients Clients { get; }

        public ClientStatsController(IClients clients)
        {
            Clients = clients;
        }

        [ConnectionServiceGet("stats/clients-os", RequiresAuthorization = true, RequiredPermissions = new[] { FeaturePermission.HasMultipleUsers })]
        public ApiResponse GetOperatingSystemStats()
        {
            var operatingSystemCounts = BuildOperatingSystemDictionary();

            // Every enum name is pre-seeded, so each increment finds its key. For example, two
            // clients on one system and one on another give 2 and 1, with every other system
            // listed as 0.
            Clients.GetClients().ForEach(c => operatingSystemCounts[c.OperatingSystem.ToString()]++);
            
            return ApiResponse.Successful(operatingSystemCounts, "Success");
        }

        [ConnectionServiceGet("stats/clients-os-active", RequiresAuthorization = true, RequiredPermissions = new[] { FeaturePermission.HasMultipleUsers })]
        public ApiResponse GetConnectedOperatingSystemStats()
        {
            var connectedOperatingSystemCounts = BuildOperatingSystemDictionary();

            // Only connected clients are counted; systems with none keep their pre-seeded zero.
            Clients.GetClients()
                .Where(c => c.Status == StatusType.STATUS_CONNECTED)
                .ForEach(c => connectedOperatingSystemCounts[c.OperatingSystem.ToString()]++);
            
            return ApiResponse.Successful(connectedOperatingSystemCounts, "Success");
        }

        [ConnectionServiceGet("stats/clients-version", RequiresAuthorization = true, RequiredPermissions = new[] { FeaturePermission.HasMultipleUsers })]
        public ApiResponse GetVersionStats()
        {
            // Groups clients by version string and counts each group; with no clients the result
            // is an empty dictionary.
            return ApiResponse.Successful(Clients.GetClients().GroupBy(c => c.ClientVersionAsString).Select(group => new KeyValuePair<string, int>(group.Key, group.Count())).ToDictionary(kvp => kvp.Key, kvp => kvp.Value), "Success");
        }

        [
            ConnectionServiceGet("stats/clients-version-active", RequiresAuthorization = true,
            RequiredPermissions = new[] {FeaturePermission.HasMultipleUsers})
        ]
        public ApiResponse GetConnectedVersionStats()
        {
            // Same grouping as GetVersionStats, limited to connected clients.
            var connectedClients = Clients.GetClients()
                .Where(c => c.Status == StatusType.STATUS_CONNECTED);
            return ApiResponse.Successful(connectedClients.GroupBy(c => c.ClientVersionAsString).Select(group => new KeyValuePair<string, int>(group.Key, group.Count())).ToDictionary(kvp => kvp.Key, kvp => kvp.Value),
                "Success");
        }

        private static Dictionary<string, int> BuildOperatingSystemDictionary()
        {
            // Built fresh on each call, because the callers increment the counts in place.
            return EnumUtils.All<OperatingSystemType>().Select(BuildKeyValuePair).ToDictionary(kvp => kvp.Key, kvp => kvp.Value);
        }
        
        private static KeyValuePair<string, int> BuildKeyValuePair(OperatingSystemType os)
        {
            return new KeyValuePair<string, int>(os.ToString(), 0);
        }
    }
}
