/*
 * Contract for building an HTTP request whose body comes from a size-limited writer.
 */
using System.Net.Http;

namespace DataBrokerClient.Client
{
	public interface IRequestBuilder
	{
		HttpRequestMessage BuildRequest(string requestUri, ISizeLimitedDataWriter writer);
	}
}
