/*
 * Disposable abstraction over an HTTP client that exposes a timeout, JSON and string posts, gets,
 * string downloads and a raw send.
 */
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace DataBrokerClient.Client
{
	public interface IHttpClientWrapper : IDisposable
	{
		TimeSpan Timeout { get; set; }
		Task<HttpResponseMessage> PostAsJsonAsync<T>(string requestUri, T value);
		Task<HttpResponseMessage> PostAsync(string requestUri, string data);
		Task<HttpResponseMessage> GetAsync(string requestUri);
		Task<string> GetStringAsync(string url);

		/// <summary>
		/// The completion option sets whether the task finishes after the headers or after the
		/// whole body; the token cancels the send.
		/// </summary>
		Task<HttpResponseMessage> SendAsync(HttpRequestMessage request,
			HttpCompletionOption completionOption,
			CancellationToken cancellationToken);
	}
}
