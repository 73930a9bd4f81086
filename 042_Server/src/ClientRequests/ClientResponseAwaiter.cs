/*
 * Matches client replies to waiting requests by id. Each token is stored in a concurrent map under
 * a new GUID. The "ClientResponse" handler registered at construction parses each reply, reads its
 * msgId and signals the matching token. The token removes itself from the map once its wait ends.
 */
using log4net;
using Newtonsoft.Json.Linq;
using Server.Controllers;
using Server.Services;
using System;
using System.Collections.Concurrent;
using System.Reflection;

namespace Server.ClientRequests
{
    public class ClientResponseAwaiter : IClientResponseAwaiter
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private readonly ConcurrentDictionary<string, ClientRequestToken> _pendingTokens =
            new ConcurrentDictionary<string, ClientRequestToken>();
        
        public int PendingRequests => _pendingTokens.Count;

        public ClientResponseAwaiter(IMessageHandler messageHandler)
        {
            // Replies are accepted under the name "ClientResponse" at the Workstation auth level.
            // Each awaiter instance registers here once.
            messageHandler.RegisterClientMessageHandler("ClientResponse", ClientAuthLevel.Workstation, OnClientResponse);
        }

        public ClientRequestToken CreateRequestToken()
        {
            var token = new ClientRequestToken(RemoveToken)
            {
                RequestId = Guid.NewGuid().ToString()
            };
            _pendingTokens.TryAdd(token.RequestId, token);
            
            return token;
        }

        public void OnClientResponse(string[] cmds, string data)
        {
            // The header check only logs warnings; the payload is still processed when the header
            // is malformed.
            CheckResponseHeader(cmds);
            
            try
            {
                // Exceptions from parsing or from completing the request are logged and swallowed,
                // not passed back to the message handler.
                var deserializedData = JObject.Parse(data);
                CompletePendingRequest(deserializedData);
            }
            catch (Exception e)
            {
                Log.Error("Failed to parse response data: ", e);
            }
        }

        private static void CheckResponseHeader(string[] cmds)
        {
            // A well-formed header has exactly two parts, the second holding the request name.
            if (cmds.Length != 2)
            {
                Log.WarnFormat("Badly formatted client response: Too few commands in response ({0})", cmds.Length);
                return;
            }

            if (string.IsNullOrEmpty(cmds[1]))
            {
                Log.WarnFormat("Badly formatted client response: No request name");
            }
        }

        private void CompletePendingRequest(JObject deserializedData)
        {
            string id;
            try
            {
                // A reply without msgId throws here and is logged and dropped.
                id = deserializedData["msgId"].Value<string>();
            }
            catch (Exception)
            {
                Log.ErrorFormat("Failed to extract msgId from client response");
                return;
            }

            ClientRequestToken pendingToken = null;
            // Ids with no pending token are ignored, whether they timed out or were never issued.
            if (_pendingTokens.TryGetValue(id, out pendingToken))
            {
                // The whole reply object, msgId included, becomes the response data.
                pendingToken.Complete(deserializedData);
            }
        }

        private void RemoveToken(ClientRequestToken token)
        {
            _pendingTokens.TryRemove(token.RequestId, out _);
        }
    }
}
