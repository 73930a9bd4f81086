/*
 * Builds a POST request whose body is written lazily. PushStreamContent runs the lambda when the
 * content is sent.
 */
using System.Net.Http;
using System.Net.Http.Headers;
using System.Reflection;
using System.Text;
using log4net;

namespace DataBrokerClient.Client
{
	public class RequestBuilder : IRequestBuilder
	{
		private const string MultipartFormData = "multipart/form-data";
		private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		public HttpRequestMessage BuildRequest(string requestUri, ISizeLimitedDataWriter writer)
		{
			Log.DebugFormat("POST data: {0}", System.DateTime.Now);
			return new HttpRequestMessage(HttpMethod.Post, requestUri)
			{
				Content = new PushStreamContent((stream, httpContent, transportContext) =>
				{
					// The lambda sets a UTF-8 multipart/form-data content type, lets the writer
					// push its data into the request stream, and then disposes the stream.
					httpContent.Headers.ContentType = new MediaTypeHeaderValue(MultipartFormData) { CharSet = Encoding.UTF8.WebName };
					writer.PushData(stream);
					// Closing the push stream marks the end of the content, and the request does
					// not complete until this happens.
					stream.Dispose();
				}, mediaType: MultipartFormData)
			};
		}
	}
}
