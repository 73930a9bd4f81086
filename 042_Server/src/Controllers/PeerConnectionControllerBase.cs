/*
 * Runs the server side of a WebRTC peer-connection handshake by relaying requests to a connected
 * client over IClientChannel. The offer path checks access and then connection status. For
 * non-Chrome clients it first sends "EnableWebRtc" and waits up to 30 seconds, then sends
 * "GetPeerConnectionOffer". The answer path checks only access before sending
 * "UsePeerConnectionAnswer". Each outcome is an ApiResponse, and every failure carries both a
 * message and a localization key.
 */
using System;
using System.Reflection;
using ApplicationDataDLL;
using ConnectionServiceClient;
using Server.ClientRequests;
using Server.Services;
using log4net;
using Newtonsoft.Json.Linq;
using GarneRo.Core.Messaging.Models;

namespace Server.Controllers
{
    public class PeerConnectionControllerBase
    {
        /// <summary>
        /// Registry used by derived controllers, through GetClient, to look up a client by numeric
        /// id.
        /// </summary>
        private readonly IClients _clients;
        private readonly IClientChannel _clientChannel;
        private readonly IAccessRightsService _accessRightsService;
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// Wait limit for the offer and answer requests. The EnableWebRtc step uses its own
        /// 30-second limit.
        /// </summary>
        private static readonly TimeSpan WebRtcTimeout = TimeSpan.FromSeconds(60);

        public PeerConnectionControllerBase(
            IClients clients, 
            IClientChannel clientChannel,
            IAccessRightsService accessRightsService)
        {
            _clients = clients;
            _clientChannel = clientChannel;
            _accessRightsService = accessRightsService;
        }
        
        protected IClient GetClient(int clientId)
        {
            return _clients.GetClientById(clientId);
        }

        /// <summary>
        /// Checks run in order: access rights, then connection status, then the client calls. A
        /// disconnected client is rejected before any message is sent to it. Exceptions from the
        /// channel calls are logged and turned into a failure carrying the exception message.
        /// </summary>
        protected ApiResponse PerformPeerConnectionOffer(RequestContext context, IClient client, string connectionId, string[] iceServers)
        {
            if (!_accessRightsService.CanAccessClient(context, client.ToClientDetails()))
                return AccessDenied(connectionId);

            if (client.Status != StatusType.Connected)
                return ClientIsDisconnected(connectionId);

            try
            {
                // Chrome clients skip the enable step and go straight to requesting an offer.
                if (client.OperatingSystem != OperatingSystemType.Chrome)
                {
                    var response = EnableWebRtc(client, connectionId);
                    // A failed enable step returns its own response, so the offer is never
                    // requested.
                    if (!response.Success)
                        return response;
                }
                
                return GetOffer(client, connectionId, iceServers);
            }
            catch (Exception e)
            {
                Log.WarnFormat("PeerConnectionOffer: connectionId: {0} Exception thrown: {1}", connectionId, e);
                return  ApiResponse.Failure(e.Message);
            }
        }

        /// <summary>
        /// Sends an empty JSON object as the payload. Only completion within 30 seconds counts, and
        /// any data the client returns is ignored.
        /// </summary>
        private ApiResponse EnableWebRtc(IClient client, string connectionId)
        {
            var result = _clientChannel.Send(client, "EnableWebRtc", new JObject(), TimeSpan.FromSeconds(30));
            
            Log.InfoFormat("Response:EnableWebRtc: clientId: {0}, connectionId: {1}, IsComplete: {2}",
                client.ID, connectionId, result.IsComplete);

            if (!result.IsComplete)
            {
                Log.WarnFormat("Response:EnableWebRtc: clientId: {0}, connectionId: {1}, client taking a long time",
                    client.ID, connectionId);
                return ApiResponse.Failure("Client taking a long time",
                    "ed-pro.errors.peer-connection.taking-a-long-time");
            }

            return ApiResponse.Successful("OK");
        }

        /// <summary>
        /// Sends the connection id and ICE servers to the client, which produces the offer. On
        /// completion, the client's reply data is returned as the success payload.
        /// </summary>
        private ApiResponse GetOffer(IClient client, string connectionId, string[] iceServers)
        {
            var webRtcOfferConfigurationObj = new WebRtcOfferConfiguration
            {
                ConnectionId =  connectionId,
                IceServers = iceServers
            };
            
            var webRtcOfferConfigurationObjJson = JObject.FromObject(webRtcOfferConfigurationObj);
            
            var result = _clientChannel.Send(client, "GetPeerConnectionOffer", webRtcOfferConfigurationObjJson, WebRtcTimeout);
            
            Log.InfoFormat("Response:GetPeerConnectionOffer: connectionId: {0}, IsComplete: {1}",
                connectionId, result.IsComplete);
            
            if (!result.IsComplete)
            {
                Log.WarnFormat("Response:GetPeerConnectionOffer: connectionId: {0} client did not respond", connectionId);
                return ApiResponse.Failure("No response from client", "ed-pro.errors.common.no-response-from-client");
            }
            
            return ApiResponse.Successful(result.Data);
        }

        /// <summary>
        /// Unlike the offer path, this does not check connection status and does not catch
        /// exceptions from the channel.
        /// </summary>
        protected ApiResponse PerformPeerConnectionAnswer(RequestContext context, IClient client, string sdp, string connectionId)
        {
            if (!_accessRightsService.CanAccessClient(context, client.ToClientDetails()))
                return AccessDenied(connectionId);

            var result = UseAnswer(client, sdp, connectionId);
            return result;
        }
        
        /// <summary>
        /// Sends the remote SDP to the client along with the connection id, client id and session
        /// id. The session id is converted to a string through interpolation.
        /// </summary>
        private ApiResponse UseAnswer(IClient client, string sdp, string connectionId)
        {
            var webRtcAnswerJObject = new WebRtcAnswer
            {
                Sdp = sdp,
                ConnectionId = connectionId,
                ClientId = client.ID,
                SessionId = $"{client.SessionID}"
            };
            var obj = JObject.FromObject(webRtcAnswerJObject);
            var result = _clientChannel.Send(client, "UsePeerConnectionAnswer", obj, WebRtcTimeout);
            Log.InfoFormat("Response:UseAnswer: connectionId: {0}, IsComplete: {1}",
                connectionId, result.IsComplete);
            
            if (!result.IsComplete)
            {
                Log.WarnFormat("Response:UseAnswer: connectionId: {0} client did not respond", connectionId);
                return ApiResponse.Failure("No response from client", "ed-pro.errors.common.no-response-from-client");
            }
            return ApiResponse.Successful(result.Data);
        }

        /// <summary>
        /// Protected and static so derived controllers can use it when GetClient finds no client.
        /// </summary>
        protected static ApiResponse ClientNotFound(string connectionId)
        {
            Log.WarnFormat("ConnectionId: {0} Client not found", connectionId);
            return ApiResponse.Failure("Client not found", "ed-pro.errors.common.client-not-found");
        }

        private static ApiResponse ClientIsDisconnected(string connectionId)
        {
            Log.WarnFormat("ConnectionId: {0} Client is disconnected", connectionId);
            return ApiResponse.Failure("Client is disconnected", "ed-pro.errors.peer-connection.client-disconnected");
        }

        protected static ApiResponse AccessDenied(string connectionId)
        {
            Log.WarnFormat("ConnectionId: {0} Access denied", connectionId);
            return ApiResponse.Failure("Access Denied", "ed-pro.errors.common.access-denied");
        }
    }
}
