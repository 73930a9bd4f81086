/*
 * Sends one request to a client and blocks until the matching reply arrives or the timeout passes.
 * The payload is tagged with a fresh request id and the timeout, sent under a "ClientRequest"
 * message name, and then the sender waits on the awaiter's token.
 */
using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Server.Services;

namespace Server.ClientRequests
{
    public class ClientRequest
    {
        private readonly IClientResponseAwaiter _awaiter;
        public TimeSpan Timeout = TimeSpan.FromSeconds(10);

        public ClientRequest(IClientResponseAwaiter awaiter)
        {
            _awaiter = awaiter;
        }

        public ClientResponse Send(IClient client, string request, JObject data)
        {
            return Send(client, request, data, Timeout);
        }
        
        public ClientResponse Send(IClient client, string request, JObject data, TimeSpan timeout)
        {
            // msgId and msgTimeout are written into data below. Reusing the same JObject for a
            // second send therefore throws here.
            if (data["msgId"] != null || data["msgTimeout"] != null)
            {
                throw new ArgumentException("Data JObject must not contain properties: msgId or msgTimeout");
            }

            // This check runs after the reserved-key check, so bad data still throws. A null
            // client gets an incomplete response, nothing is sent, and Request stays null.
            if (client == null)
            {
                return new ClientResponse { IsComplete = false};
            }
            
            // The token is registered before sending, so a reply that arrives at once still finds
            // it.
            var token = _awaiter.CreateRequestToken();
            data["msgId"] = token.RequestId;
            data["msgTimeout"] = timeout;
            
            client.SendMessageToClient("ClientRequest\u0001" + request,
                data.ToString(Formatting.None));

            var response = token.WaitForResponse(timeout);
            response.Request = request;
            
            return response;
        }
    }
}
