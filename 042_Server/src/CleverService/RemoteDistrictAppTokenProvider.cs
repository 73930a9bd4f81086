/*
 * Fetches a district's app token from a licence server. The public method first insists on a
 * non-empty licence key and then blocks on the HTTPS lookup. That lookup builds a GET URL from the
 * base URI, district id and licence key, and reads the JSON body. Network errors, a missing
 * stream, bad JSON or a missing access_token field all come back as an empty string rather than an
 * exception.
 */
using System;
using System.IO;
using System.Net;
using System.Reflection;
using System.Threading.Tasks;
using log4net;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Server.CleverService
{
    public class RemoteDistrictAppTokenProvider : IDistrictAppTokenProvider
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly string _licenceServerUri;
        /// <summary>
        /// Builds the WebRequest for a URL and is supplied by the caller.
        /// </summary>
        private readonly Func<string, WebRequest> _createWebRequest;
        /// <summary>
        /// Called on every lookup, twice per token request, so the current key value is always
        /// used.
        /// </summary>
        private readonly Func<string> _getLicenceKey;

        public RemoteDistrictAppTokenProvider(string licenceServerUri, Func<string, WebRequest> createWebRequest,
            Func<string> getLicenceKey)
        {
            _licenceServerUri = licenceServerUri;
            _createWebRequest = createWebRequest;
            _getLicenceKey = getLicenceKey;
        }

        public string GetDistrictAppToken(string districtId)
        {
            if (string.IsNullOrEmpty(_getLicenceKey()))
            {
                throw new Exception("Invalid, missing or empty licence key");
            }

            Log.InfoFormat("Retrieving the district app token for districtId: {0}", districtId);
            // .Result blocks this thread until the read ends. Exceptions other than WebException
            // arrive wrapped in AggregateException.
            var token = GetDistrictAppTokenFromLicenseServerHttps(districtId).Result;
            Log.InfoFormat("Retrieved the district app token (length: {0})", token.Length);
            return token;
        }

        private async Task<string> GetDistrictAppTokenFromLicenseServerHttps(string districtId)
        {
            // An empty district id returns "" without any network call.
            if (string.IsNullOrEmpty(districtId))
            {
                return string.Empty;
            }

            // With base "{base}" and district "d1", this gives
            // "{base}/api/clever/district-app-token/d1?LicenceKey=" followed by the key. Neither
            // value is URL-escaped.
            var uri = $"{_licenceServerUri}/api/clever/district-app-token/{districtId}?LicenceKey={_getLicenceKey()}";

            WebResponse response;

            try
            {
                var request = _createWebRequest($"{uri}");
                request.Method = "GET";

                // HttpWebRequest raises WebException for failed connections and non-success HTTP
                // status codes, so those cases reach the catch below.
                response = request.GetResponse();
            }
            catch (WebException ex)
            {
                Log.Error(ex);
                return string.Empty;
            }

            var stream = response.GetResponseStream();
            if (stream == null)
            {
                return string.Empty;
            }

            using (var reader = new StreamReader(stream))
            {
                var body = await reader.ReadToEndAsync();

                return ExtractTokenFromJson(body);
            }
        }

        private static string ExtractTokenFromJson(string body)
        {
            JObject json;

            try
            {
                json = JObject.Parse(body);
            }
            catch (JsonReaderException)
            {
                return "";
            }

            // A body such as {"access_token":"x"} yields "x". A body without that field yields "".
            return json["access_token"]?.ToString() ?? "";
        }
    }
}
