/*
 * Wraps one HttpClient behind IHttpClientWrapper. Both constructors give it a 60-minute timeout,
 * drop the Expect: 100-continue header and turn on chunked transfer encoding. The wrapper owns the
 * client, and Dispose releases it, so no call should follow Dispose.
 */
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace DataBrokerClient.Client
{
    public class HttpClientWrapper : IHttpClientWrapper
    {
        private readonly TimeSpan requestTimeout = TimeSpan.FromMinutes(60);
        private readonly HttpClient _httpClient;

        /// <summary>
        /// HttpClient rejects a timeout change once it has sent its first request, so this must be
        /// set before any call.
        /// </summary>
        public TimeSpan Timeout
        {
            get
            {
                return _httpClient.Timeout;
            }
            set
            {
                _httpClient.Timeout = value;
            }
        }

        public HttpClientWrapper()
        {
            _httpClient = new HttpClient { Timeout = requestTimeout };

            _httpClient.DefaultRequestHeaders.ExpectContinue = false;
            // Chunked encoding lets request bodies be streamed without a known Content-Length.
            _httpClient.DefaultRequestHeaders.TransferEncodingChunked = true;
        }

        public HttpClientWrapper(WebRequestHandler handler)
        {
            _httpClient = new HttpClient(handler) { Timeout = requestTimeout };
            _httpClient.DefaultRequestHeaders.ExpectContinue = false;
            _httpClient.DefaultRequestHeaders.TransferEncodingChunked = true;
        }

        public Task<HttpResponseMessage> PostAsJsonAsync<T>(string requestUri, T value)
        {
            return _httpClient.PostAsJsonAsync(requestUri, value);
        }

        /// <summary>
        /// StringContent sends the text as UTF-8 with a text/plain media type.
        /// </summary>
        public Task<HttpResponseMessage> PostAsync(string requestUri, string data)
        {
            return _httpClient.PostAsync(requestUri, new StringContent(data));
        }

        /// <summary>
        /// Whatever completionOption is passed, the task completes once the headers arrive. The
        /// body then stays on the connection until the caller reads or disposes the response.
        /// </summary>
        public Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, HttpCompletionOption completionOption, CancellationToken cancellationToken)
        {
            // Set completion to not wait till the entire data is read (which leads to memory issues for large payloads)
            return _httpClient.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, cancellationToken);
        }

        public Task<HttpResponseMessage> GetAsync(string requestUri)
        {
            return _httpClient.GetAsync(requestUri);
        }

        public Task<string> GetStringAsync(string url)
        {
            return _httpClient.GetStringAsync(url);
        }

        public void Dispose()
        {
            _httpClient.Dispose();
        }
    }
}
