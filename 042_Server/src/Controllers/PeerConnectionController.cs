/*
 * Exposes the peerconnection/offer and peerconnection/answer routes. They look a client up by id
 * and hand the WebRTC offer or answer to the shared logic in PeerConnectionControllerBase. Unlike
 * the thumbnail controllers, these routes make no feature or group-policy check here and never
 * start desktop sending. A missing client returns ClientNotFound with the connection id.
 */
namespace Server.Controllers
{
    using System.Reflection;
    using log4net;
    using Server.ClientRequests;
    using Server.Services;
    using ConnectionServiceClient;

    public class PeerConnectionController : PeerConnectionControllerBase
    {
        /// <summary>
        /// Protected, so derived types can use it; the logger is named after
        /// PeerConnectionController because the static initializer runs in this class.
        /// </summary>
        protected static readonly ILog Log =
            LogManager.GetLogger(MethodInfo.GetCurrentMethod().DeclaringType);
        public PeerConnectionController(IClients clients, IClientChannel clientChannel, IAccessRightsService accessRightsService) : base(clients, clientChannel, accessRightsService)
        {
        }

        [ConnectionServiceGet("peerconnection/offer")]
        public ApiResponse PeerConnectionOffer(RequestContext context, int clientId, string connectionId, params string[] iceServers)
        {
            Log.InfoFormat("PeerConnectionOffer: clientId: {0}, connectionId: {1}", clientId, connectionId);

            var client = GetClient(clientId);

            if (client == null)
            {
                return ClientNotFound(connectionId);
            }

            return PerformPeerConnectionOffer(context, client, connectionId, iceServers);
        }

        [ConnectionServicePost("peerconnection/answer")]
        public ApiResponse PeerConnectionAnswer(RequestContext context, int clientId, string sdp, string connectionId)
        {
            Log.InfoFormat("PeerConnectionAnswer: clientId: {0}, connectionId: {1}", clientId, connectionId);

            var client = GetClient(clientId);
            if (client == null)
            {
                return ClientNotFound(connectionId);
            }

            return PerformPeerConnectionAnswer(context, client, sdp, connectionId);
        }
    }
}
