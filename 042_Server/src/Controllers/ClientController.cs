/*
 * Answers two GET routes about clients, and each checks access before returning data. Data looks
 * up one client by id and returns its data, or a failure if the client is missing or the caller
 * may not see it. Status gathers the members of every group whose GroupGuid matches and checks
 * access to all of them at once. It then marks each member with its status text and with whether
 * it also sits in the built-in lock or no-internet groups. Every group lookup goes through
 * GetInternalGroupMembers.
 */
using ApplicationDataDLL;
using ConnectionServiceClient;
using log4net;
using Server.Services;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace Server.Controllers
{
    public class ClientController
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private readonly IClients _clients;
        private readonly IClsGroups _groups;
        private readonly IClientsInGroupsProvider _clientsInGroupProvider;
        private readonly IAccessRightsService _accessRightsService;

        public ClientController(IClients clients, IClsGroups groups, IClientsInGroupsProvider clientsInGroupProvider, IAccessRightsService accessRightsService)
        {
            _clients = clients;
            _groups = groups;
            _clientsInGroupProvider = clientsInGroupProvider;
            _accessRightsService = accessRightsService;
        }

        [ConnectionServiceGet("client/data")]
        public ApiResponse Data(RequestContext context, int clientId)
        {
            Log.InfoFormat("Client: Get Data: clientId: {0}", clientId);
            // A null result is the only not-found signal, and the access check below needs a real
            // client to build its details.
            var client = _clients.GetClientById(clientId);
            if (client == null)
            {
                Log.WarnFormat("ClientId: {0} Client not found", clientId);
                return ApiResponse.Failure("Client not found", "ed-pro.errors.common.client-not-found");

            }

            if (!_accessRightsService.CanAccessClient(context, client.ToClientDetails()))
            {
                Log.WarnFormat("ClientId: {0} Access denied", clientId);
                return ApiResponse.Failure("Access Denied", "ed-pro.errors.common.access-denied");
            }

            return ApiResponse.Successful(client.ToClientData(), "Success", "response.success");
        }

        [ConnectionServiceGet("client/status")]
        public ApiResponse Status(RequestContext context, string groupId)
        {
            // An unknown groupGuid yields an empty array, which goes to the access check
            // unchanged.
            var clients = GetInternalGroupMembers(groupId).ToArray();
            if (!_accessRightsService.CanAccessClients(context, clients.Select(c => c.ToClientDetails())))
            {
                // Only the first 50 entries go into the log line, which keeps it short for large
                // groups.
                Log.WarnFormat("Access Denied: ClientIds: {0}", string.Join(",", clients.Take(50)));
                return ApiResponse.Failure("Access Denied", "ed-pro.errors.common.access-denied");
            }

            // Both are lazy sequences, so each Contains below runs the group lookups again.
            var lockedClients = GetLockScreenClientIds();
            var internetDisabledClients = GetInternetDisabledClientIds();

            // Each client becomes one status entry. For example, a member of both LockComputers
            // and DisabledInternet comes out with IsScreenLocked and IsInternetDisabled both true.
            return ApiResponse.Successful(clients
                .Select(c => new ClientBuiltInStatus(c.ID) {Status = c.Status.ToString()})
                .Select(c =>
                {
                    c.IsScreenLocked = lockedClients.Contains(c.Id);
                    return c;
                })
                .Select(c =>
                {
                    c.IsInternetDisabled = internetDisabledClients.Contains(c.Id);
                    return c;
                }).ToArray(), "Success", "response.success");
        }

        /// <summary>
        /// Collects the ids of members of either no-internet group. A client in both is listed
        /// twice, which does not affect Contains.
        /// </summary>
        private IEnumerable<int> GetInternetDisabledClientIds()
        {
            var disableInternetGroup = BuiltInGroups.DisabledInternet;
            var remoteControlGroup = BuiltInGroups.RemoteControlCSEnforceNoInternet;

            return GetInternalGroupMembers(clsBuiltInGroupGUIDS.GetBuiltInGroupGuid(disableInternetGroup))
                .Concat(GetInternalGroupMembers(clsBuiltInGroupGUIDS.GetBuiltInGroupGuid(remoteControlGroup))).Select(c => c.ID);
        }

        /// <summary>
        /// Membership in either the lock group or the block-keyboard-and-mouse group counts as
        /// screen locked.
        /// </summary>
        private IEnumerable<int> GetLockScreenClientIds()
        {
            var lockComputersGroup = BuiltInGroups.LockComputers;
            var hardLockComputersGroup = BuiltInGroups.BlockKeyboardAndMouse;

            return GetInternalGroupMembers(clsBuiltInGroupGUIDS.GetBuiltInGroupGuid(lockComputersGroup))
                .Concat(GetInternalGroupMembers(clsBuiltInGroupGUIDS.GetBuiltInGroupGuid(hardLockComputersGroup))).Select(c => c.ID);
        }

        private IEnumerable<IClient> GetClients(int[] clientIds)
        {
            return clientIds.Select(clientId => _clients.GetClientById(clientId)).Where(c => c != null);
        }

        /// <summary>
        /// Reads the group list copy and keeps every group whose GroupGuid equals the string
        /// exactly. It then flattens their clients, ordered by ID. Duplicates across matching
        /// groups are kept, and no match gives an empty sequence.
        /// </summary>
        private IEnumerable<IClient> GetInternalGroupMembers(string groupGuid)
        {
            return _groups.CopyOfGroupList
                .Where(g => g.GroupGuid == groupGuid)
                .SelectMany(g => _clientsInGroupProvider.GroupClients(g))
                .OrderBy(c => c.ID);
        }
    }

    /// <summary>
    /// Holds the per-client result of Status. Id is fixed at construction, while Status starts as
    /// the Unknown text and both flags start false until Status sets them.
    /// </summary>
    public struct ClientBuiltInStatus
    {
        private readonly int rs;
        public int Id => rs;
        public string Status;
        public bool IsScreenLocked;
        public bool IsInternetDisabled;

        public ClientBuiltInStatus(int id)
        {
            rs = id;
            Status = StatusType.Unknown.ToString();
            IsScreenLocked = false;
            IsInternetDisabled = false;
        }
    }

    /// <summary>
    /// Width and height for one client's thumbnail on a connection, mapped to camelCase JSON names.
    /// </summary>
    public class ThumbnailSize
    {
        [Newtonsoft.Json.JsonProperty("connectionId")]
        public string ConnectionId;
        [Newtonsoft.Json.JsonProperty("clientId")]
        public int ClientId;
        [Newtonsoft.Json.JsonProperty("width")]
        public int Width;
        [Newtonsoft.Json.JsonProperty("height")]
        public int Height;
    }
}
