/*
 * Interface over HttpClient's SendAsync, with a completion option and cancellation, and over
 * GetAsync.
 */
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace Server.DataExtraction
{
    public interface IHttpClientWrapper
    {
        Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, HttpCompletionOption completionOption,
            CancellationToken token);

        Task<HttpResponseMessage> GetAsync(string requestUri);
    }
}
