/*
 * Talks to a remote data-extraction endpoint over HTTP. Every URL is the configured endpoint plus
 * an /api/v1/data path and the license key. Settings are fetched and validated, throwing on
 * failure. Source lists and per-source status are fetched with failures logged and replaced by an
 * empty list or default value. SendData streams a source's records as a gzip-compressed, chunked
 * JSON array while the request is being sent.
 */
using System;
using System.Collections.Generic;
using System.IO.Compression;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using DataBrokerClient.DataProvider;
using log4net;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Reflection;
using DataBrokerClient.Client;

namespace Server.DataExtraction
{
    /// <summary>
    /// Settings from the endpoint; GetSettings rejects a response whose schedule is null or blank.
    /// </summary>
    public class SettingsResponse
    {
        [JsonProperty("enabled")]
        public bool Enabled { get; set; }

        [JsonProperty("schedule")]
        public string Schedule { get; set; }
    }

    public class DataExtractionApiService : IDataExtractionApiService
    {
        /// <summary>
        /// This limit is passed to the writer as both its message size and chunk size.
        /// </summary>
        private const int MaxMessageSize = int.MaxValue;
        private const int PostPageSize = int.MaxValue;
        private readonly string _endpoint;
        private readonly string _licenseKey;
        private readonly IHttpClientWrapper _httpClient;
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public DataExtractionApiService(string licenseKey, IHttpClientWrapper httpClient, Models.DataExtractionConfiguration configuration)
        {
            _endpoint = configuration.Endpoint;
            _licenseKey = licenseKey;
            _httpClient = httpClient;
        }

        public async Task<SettingsResponse> GetSettings()
        {
            var fullPath = _endpoint + "/api/v1/data/settings/" + _licenseKey;
            Log.Info($"Getting settings from '{_endpoint}'");

            // Blocks on .Result rather than awaiting, so this method runs synchronously up to the
            // body read.
            var response = _httpClient.GetAsync(fullPath).Result;

            Log.Info($"Got settings from '{_endpoint}'");

            if (!response.IsSuccessStatusCode)
            {
                throw new Exception($"Error reaching remote endpoint {_endpoint}, code: ${response.StatusCode}");
            }

            var stringResult = response.Content.ReadAsStringAsync();

            var settings = JsonConvert.DeserializeObject<SettingsResponse>(await stringResult);
            // A null result or a blank schedule counts as failure even when the status was
            // success.
            if (settings == null || String.IsNullOrWhiteSpace(settings.Schedule))
            {
                throw new Exception($"Error parsing response from endpoint {_endpoint}, code: ${response.StatusCode}");
            }

            return settings;
        }

        /// <summary>
        /// Never throws: a non-success status or any exception is logged and default(T) is
        /// returned, which is null for reference types.
        /// </summary>
        public async Task<T> GetSourceStatus<T>(string source)
        {
            try
            {
                var result = await _httpClient.GetAsync(_endpoint + "/api/v1/data/deliver/status/" + source + "/" + _licenseKey);

                if (result.IsSuccessStatusCode)
                    return JsonConvert.DeserializeObject<T>(await result.Content.ReadAsStringAsync());

                Log.Error($"Failed to retrieve status for source '{source}' from '{_endpoint}', Reason: '{result.StatusCode}'");
                return default(T);
            }
            catch (Exception ex)
            {
                Log.Error($"Failed to retrieve status for source '{source}' from '{_endpoint}'", ex);
                return default(T);
            }
        }

        public async Task<List<string>> GetDataSourcesToExport()
        {
            try
            {
                var result = await _httpClient.GetAsync(_endpoint + "/api/v1/data/deliver/sources/" + _licenseKey);

                if (result.IsSuccessStatusCode)
                    return JsonConvert.DeserializeObject<List<string>>(await result.Content.ReadAsStringAsync()) ?? new List<string>();

                Log.Error($"Failed to retrieve sources from '{_endpoint}', Reason: '{result.StatusCode}'");
                return new List<string>();
            }
            catch (Exception ex)
            {
                Log.Error($"Failed to retrieve sources from '{_endpoint}'", ex);
                return new List<string>();
            }
        }

        /// <summary>
        /// Exceptions, including cancellation through the token, are logged and swallowed, so the
        /// caller's await completes normally on failure.
        /// </summary>
        public async Task SendData(string source, IEnumerable<JObject> sourceData, CancellationToken cancellationToken, IDataProvider dataProvider)
        {
            try
            {
                // The interceptor wraps the data provider and is handed to the serializer together
                // with the records.
                var screenshotDataInterceptor = new ScreenshotDataInterceptor(dataProvider);

                // ResponseContentRead makes the call complete only after the response body has
                // been read.
                await _httpClient.SendAsync(CreateStreamableHttpRequestMessage(new PagingJsonSerializerWithoutEmpties(source, sourceData, screenshotDataInterceptor), _endpoint + "/api/v1/data/deliver/" + source + "/" + _licenseKey),
                    HttpCompletionOption.ResponseContentRead, cancellationToken);
            }
            catch (Exception ex)
            {
                Log.Error($"Failed to send data to source '{source}' from '{_endpoint}'", ex);
            }
        }

        private static HttpRequestMessage CreateStreamableHttpRequestMessage(IPagingDataSerializer pagingJsonSerializerWithoutEmpties, string requestUri)
        {
            var httpRequestMessage = new HttpRequestMessage(HttpMethod.Post, requestUri)
            {
                Content = new PushStreamContent((stream, content, ctx) =>
                {
                    using (var gzip = new GZipStream(stream, CompressionLevel.Optimal))
                    {
                        var writer = new CustomPagingInterruptableSizeLimitedJsonArrayWriter(pagingJsonSerializerWithoutEmpties, MaxMessageSize, MaxMessageSize, new InfiniteTimeChecker());
                        writer.PushData(gzip);
                        stream.Close();
                    }
                }),
                Headers =
                {
                    TransferEncodingChunked = true
                }
            };

            // Content-Encoding is cleared and then set to gzip, matching the GZipStream wrapping
            // in the push callback.
            httpRequestMessage.Content.Headers.ContentEncoding.Clear();
            httpRequestMessage.Content.Headers.ContentEncoding.Add("gzip");

            return httpRequestMessage;
        }
    }
}
