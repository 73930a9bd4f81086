/*
 * Creates request executors that all share one HttpClient, which is made on first use from a
 * separate service collection's client factory.
 */
using System;
using System.Net.Http;
using Microsoft.Extensions.DependencyInjection;

namespace ConnectionServiceClient
{
    public static class RequestExecutorExtensions
    {
        private static HttpClient _httpClient;

        private static HttpClient Client
        {
            get
            {
                if (_httpClient == null)
                {
                    // The service provider is built only to obtain the factory and is not kept.
                    _httpClient = new ServiceCollection()
                        .AddHttpClient()
                        .BuildServiceProvider()
                        .GetService<IHttpClientFactory>()
                        .CreateClient();
                }

                return _httpClient;
            }
        }

        public static RequestExecutor BuildExecutor(this IHubProxyWrapper proxy, string request, Guid guid,
            IHubConnectionWrapper connection, string configurationServiceUrl)
        {
            // Each executor gets its own wrapper around the same shared client.
            var httpClient = new HttpClientWrapper(Client);
            return new RequestExecutor(request, guid, proxy, httpClient, connection, configurationServiceUrl);
        }
    }
}
