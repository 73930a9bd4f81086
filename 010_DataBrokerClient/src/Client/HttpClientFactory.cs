/*
 * Creates a new HttpClientWrapper on each call, either with HttpClient's default handler or around
 * a supplied WebRequestHandler.
 */
using System.Net.Http;

namespace DataBrokerClient.Client
{
    public class HttpClientFactory : IHttpClientFactory
    {
        public IHttpClientWrapper GetHttpClient()
        {
            return new HttpClientWrapper();
        }

        public IHttpClientWrapper GetHttpClient(WebRequestHandler handler)
        {
            return new HttpClientWrapper(handler);
        }
    }
}
