/*
 * Contract for getting HTTP client wrappers, either default or built on a given WebRequestHandler.
 */
using System.Net.Http;

namespace DataBrokerClient.Client
{
	public interface IHttpClientFactory
	{
		IHttpClientWrapper GetHttpClient();
		IHttpClientWrapper GetHttpClient(WebRequestHandler handler);
	}
}
