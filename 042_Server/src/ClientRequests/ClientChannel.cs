/*
 * Sends a named request to a client and returns its reply. The request either blocks with a
 * caller-chosen timeout, or runs as a thread-pool task using the default timeout.
 */
using System;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using Server.Controllers;
using Server.Services;

namespace Server.ClientRequests
{
    public class ClientChannel : IClientChannel
    {
        private readonly IClientResponseAwaiter _awaiter;

        public ClientChannel(IMessageHandler messageHandler)
        {
            // Building the awaiter registers its reply handler with messageHandler. Every request
            // from this channel shares that one awaiter and registration.
            _awaiter = new ClientResponseAwaiter(messageHandler);
        }

        public Task<ClientResponse> SendAsync(IClient client, string request, JObject data)
        {
            return Task.Run(() => new ClientRequest(_awaiter).Send(client, request, data));
        }

        public ClientResponse Send(IClient client, string request, JObject data, TimeSpan timeout)
        {
            return new ClientRequest(_awaiter).Send(client, request, data, timeout);
        }
    }
}
