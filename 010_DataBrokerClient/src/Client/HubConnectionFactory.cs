using Microsoft.AspNet.SignalR.Client;
using Microsoft.AspNet.SignalR.Client.Http;
using Microsoft.AspNet.SignalR.Client.Transports;

namespace DataBrokerClient.Client
{
    public class HubConnectionFactory : IHubConnectionFactory
    {
        public IHubConnectionWrapper GetConnection(string hubUrl, string queryString)
        {
            return new HubConnectionWrapper(hubUrl, queryString);
        }
    }
}
