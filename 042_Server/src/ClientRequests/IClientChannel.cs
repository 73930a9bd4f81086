using System;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using Server.Services;

namespace Server.ClientRequests
{
    /// <summary>
    /// A ClientChannel is a particular method of communication between the server and client
    /// e.g. TCP or Websockets
    /// </summary>
    public interface IClientChannel
    {
        Task<ClientResponse> SendAsync(IClient client, string request, JObject data);
        ClientResponse Send(IClient client, string request, JObject data, TimeSpan timeout);
    }
}
