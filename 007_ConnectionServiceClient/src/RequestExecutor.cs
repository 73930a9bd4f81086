/*
 * Runs one incoming request's work off the calling thread and posts the outcome back to the
 * connection service over HTTP. Execute runs the work on the thread pool and, on success, posts a
 * JSON body to the ok endpoint. If the work throws, the exception is serialized and posted to the
 * error endpoint instead. Both bodies carry metadata with the request name and id, and both
 * endpoint paths end in the current connection id. ExecuteWithoutResponse runs the work but sends
 * nothing back and only logs failures.
 */
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Reflection;
using System.Threading.Tasks;
using GarneRo.Core;
using GarneRo.Core.Extensions;
using log4net;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ConnectionServiceClient
{
    public class RequestExecutor
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly IHttpClientWrapper _client;
        private readonly IHubConnectionWrapper _connection;
        private readonly string _configurationServiceUrl;

        public RequestExecutor(string request, Guid guid, IHubProxyWrapper proxy, IHttpClientWrapper client, IHubConnectionWrapper connection,
            string configurationServiceUrl)
        {
            _client = client;
            _connection = connection;
            _configurationServiceUrl = configurationServiceUrl;
            Request = request;
            Guid = guid;
            Proxy = proxy;
        }

        public string Request { get; }

        public Guid Guid { get; }

        public IHubProxyWrapper Proxy { get; }

        public Task Execute(Action function)
        {
            return ExecuteRequest(() =>
            {
                Log.DebugFormat("Execute: Guid: {0}, Request: {1}", Guid, Request);
                function();
                // Actions have no result, so success is reported with an empty JSON object.
                SendResponse(new JObject());
            });
        }

        public async Task ExecuteWithoutResponse(Action function)
        {
            try {
                // Exceptions are caught and logged, so the returned task completes normally even
                // when the work fails.
                await Task.Run(function);
            }
            catch (Exception e) {
                Log.Error("Error executing (with no response): ", e);
            }
        }

        public Task Execute(Func<JObject> function)
        {
            return ExecuteRequest(() =>
            {
                // Exceptions from the function or from this conversion reach ExecuteRequest's
                // catch and are reported to the error endpoint.
                var result = JObject.FromObject(function());
                // Serializing just to measure the length is costly, so it happens only when debug
                // logging is on.
                if (Log.IsDebugEnabled)
                {
                    Log.DebugFormat("Execute: Guid: {0}, Request: {1} with length: {2}",
                        Guid,
                        Request,
                        JsonConvert.SerializeObject(result).Length);
                }
                SendResponse(result);
            });
        }

        private async Task ExecuteRequest(Action function)
        {
            try
            {
                await Task.Run(function);
            }
            catch (Exception ex)
            {
                await SendError(ex);
            }
        }

        /// <summary>
        /// Because it returns void, the code that calls it does not wait for the POST; send
        /// failures are only logged here and never reach the error endpoint.
        /// </summary>
        private async void SendResponse(JObject result)
        {
            try
            {
                var uri = BuildOkUri();
                var responseContent = BuildResponseContent("Result", result);

                await SendPostToConnectionService(responseContent, uri);
            }
            catch (Exception e)
            {
                Log.ErrorFormat("Error sending response to connection service: {0}", e);
            }
        }

        private async Task SendError(Exception ex)
        {
            try
            {
                var uri = BuildErrorUri();
                var responseContent = BuildResponseContent("Exception", JObject.FromObject(ex));

                await SendPostToConnectionService(responseContent, uri);
            }
            catch (Exception e)
            {
                Log.ErrorFormat("Unable to send error response to connection service: '{1}'. Original Error: '{0}'", ex, e);
            }
        }

        private async Task SendPostToConnectionService(JObject requestContent, Uri uri)
        {
            var content = requestContent.ToString(Formatting.None);
            var httpRequest = new HttpRequestMessage(HttpMethod.Post, uri
                ){
                    Content = new StringContent(content)
                };

            // A non-success status is logged with a truncated body, its full length and the target
            // URI; no exception is raised.
            using (var response = await _client.SendAsync(httpRequest))
            {
                if (!response.IsSuccessStatusCode)
                {
                    Log.ErrorFormat("HTTP Error, unable to send response:\n\t\tError: '{0}'\n\t\tResponse '{1}'\n\t\tTo Uri: '{2}'\n\t\tSize: {3}",
                                    response.StatusCode,
                                    content.Truncate(100),
                                    uri,
                                    content.Length);
                }
            }
            
        }

        private Uri BuildOkUri()
        {
            return BuildResponseUri("ok");
        }

        private Uri BuildErrorUri()
        {
            return BuildResponseUri("error");
        }

        private Uri BuildResponseUri(string controller)
        {
            // Relative resolution follows Uri rules: with a base path ending in svc/ and
            // connection id abc the path becomes svc/api/response/ok/abc, but if the base path
            // ends in svc without a slash, svc is replaced and the path becomes
            // api/response/ok/abc.
            return new Uri(new Uri(_configurationServiceUrl), $"api/response/{controller}/{_connection.ConnectionId}");
        }

        private JObject BuildResponseContent(string resultKey, JObject result)
        {
            JObject metaData = BuildMetadata();

            // Body shape: {Metadata: {RequestResponse, RequestId}, Result} on success, or
            // Exception in place of Result on failure.
            return new JObject { { "Metadata", metaData }, { resultKey, result } };
        }

        private JObject BuildMetadata()
        {
            // A null request name is replaced so the RequestResponse property is always a string.
            return new JObject { { "RequestResponse", Request ?? "" }, { "RequestId", Guid } };
        }
    }
}
