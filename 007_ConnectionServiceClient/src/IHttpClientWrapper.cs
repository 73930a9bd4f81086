/*
 * Wraps asynchronous sending of an HttpRequestMessage behind an interface that returns the
 * response task.
 */
using System.Net.Http;
using System.Threading.Tasks;

namespace ConnectionServiceClient
{
    public interface IHttpClientWrapper
    {
        Task<HttpResponseMessage> SendAsync(HttpRequestMessage request);
    }
}
