/*
 * Fetches a device's enrollment from the enrollment service with an HTTP GET and returns it as an
 * Option. A non-OK status, a transport error or an unusable payload all give None. Both public
 * fetch methods validate the device id and open a logging scope that carries the device and
 * organisation. They then call a shared request routine that builds the URI and headers from
 * configuration, sends the request and unwraps the JSON result envelope. GetDeviceEnrollment uses
 * the named HTTP client, while RefreshDeviceEnrollment uses the factory's default client. Bad
 * configuration throws an exception instead of returning None.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

using Taltetra.Enrollment.Models;
using Taltetra.Service.Common;

using LanguageExt;

using Microsoft.Extensions.Logging;

using Newtonsoft.Json.Linq;

using static LanguageExt.Prelude;

namespace Taltetra.Enrollment.Client
{
    /// <summary>
    /// Represents a client for interacting with the Enrollment Service.
    /// </summary>
    public class EnrollmentClient : IEnrollmentClient
    {
        /// <summary>
        /// Has the same value as Constants.HttpClientName, which the registration extension uses,
        /// so the named client created here picks up the options and handlers configured there.
        /// </summary>
        public const string HttpClientName = "enrollment-client";

        private readonly IHttpClientFactory _clientFactory;
        private readonly IEnrollmentClientConfiguration _configuration;
        private readonly ILogger<EnrollmentClient> _logger;

        /// <summary>
        /// Initializes a new <see cref="EnrollmentClient"/> instance using the specified arguments.
        /// </summary>
        /// <param name="clientFactory">An <see cref="IHttpClientFactory"/> instance used to create HTTP clients.</param>
        /// <param name="configuration">An <see cref="IEnrollmentClientConfiguration"/> instance containing the client configuration.</param>
        /// <param name="logger">An <see cref="ILogger{EnrollmentClient}"/> instance that provides logging functionality for the client.</param>
        public EnrollmentClient(IHttpClientFactory clientFactory, IEnrollmentClientConfiguration configuration, ILogger<EnrollmentClient> logger)
        {
            _clientFactory = clientFactory;
            _configuration = configuration;
            _logger = logger;
        }

        /// <inheritdoc />
        public OptionAsync<DeviceEnrollmentModel> GetDeviceEnrollmentAsync(string deviceId, string orgKey, CancellationToken cancellation = default) => GetDeviceEnrollment(deviceId, orgKey, cancellation).ToAsync();

        /// <inheritdoc />
        public async Task<Option<DeviceEnrollmentModel>> GetDeviceEnrollment(string deviceId, string orgKey, CancellationToken cancellation = default)
        {
            // A blank id throws here rather than producing None, so callers must handle this
            // exception apart from the Option result.
            if (string.IsNullOrWhiteSpace(deviceId))
                throw new ArgumentException("Value cannot be null or whitespace.", nameof(deviceId));

            // Throws OperationCanceledException before any logging or network work when the token
            // is already cancelled.
            cancellation.ThrowIfCancellationRequested();

            // The scope adds DeviceId and OrgKey to every log entry written during the request and
            // stays open until the awaited result is back.
            using (BeginDeviceScope(deviceId, orgKey))
            {
                return await SendRequest(deviceId, orgKey, HttpClientName, cancellation);
            }
        }

        /// <inheritdoc />
        public async Task<Option<DeviceEnrollmentModel>> RefreshDeviceEnrollment(string deviceId, string orgKey, CancellationToken cancellation = default)
        {
            if (string.IsNullOrWhiteSpace(deviceId))
                throw new ArgumentException("Value cannot be null or whitespace.", nameof(deviceId));

            cancellation.ThrowIfCancellationRequested();

            using (BeginDeviceScope(deviceId, orgKey))
            {
                // A null client name makes SendRequest call CreateClient() with no name, so
                // options and handlers registered under HttpClientName do not apply to refreshes.
                return await SendRequest(deviceId, orgKey, null, cancellation);
            }
        }

        private async Task<Option<DeviceEnrollmentModel>> SendRequest(string deviceId, string orgKey, string httpClientName, CancellationToken cancellation)
        {
            _logger.LogInformation("Requesting Enrollment for device '{0}' in organisation '{1}'", deviceId, orgKey);

            // Built outside the try, so an invalid URI or shared secret escapes as
            // ArgumentException instead of becoming None.
            var request = BuildRequest(deviceId, orgKey);

            try
            {
                using (var client = httpClientName == null ? _clientFactory.CreateClient() : _clientFactory.CreateClient(httpClientName))
                {
                    _logger.LogInformation("Requesting from {0}", request.RequestUri);

                    // Only HttpRequestException is caught below, so cancellation and timeout
                    // exceptions from SendAsync reach the caller.
                    var response = await client.SendAsync(request, cancellation);

                    _logger.LogInformation("Received Response from {0}: {1}", request.RequestUri, response.StatusCode);

                    // Any status other than 200, including other 2xx codes, falls through to None
                    // without the body being read.
                    if (response.StatusCode == HttpStatusCode.OK)
                        return await ExtractEnrollmentResponse(deviceId, orgKey, response);
                }
            }
            catch (HttpRequestException ex)
            {
                _logger.LogError(ex, "Exception while requesting Enrollment State");
            }

            return None;
        }

        private async Task<Option<DeviceEnrollmentModel>> ExtractEnrollmentResponse(string deviceId, string orgKey, HttpResponseMessage response)
        {
            _logger.LogInformation("Retrieving Enrollment for device '{0}' in organisation '{1}'", deviceId, orgKey);

            // Expects a JSON object body. JObject.Parse throws on invalid JSON or on a root that
            // is not an object, and SendRequest does not catch that exception.
            var content = JObject.Parse(await response.Content.ReadAsStringAsync());

            if (!content.ContainsKey("result"))
            {
                _logger.LogWarning("Response did not contain a service result");
                return None;
            }

            // The "result" member is read as a ServiceResult envelope, and its Success flag and
            // Data payload are then checked in turn.
            var result = content["result"].ToObject<ServiceResult<DeviceEnrollmentModel>>();

            if (result == null)
            {
                _logger.LogWarning("Response ServiceResult was null");
                return None;
            }

            if (!result.Success)
            {
                _logger.LogWarning("Response was successful but failed to retrieve enrollment state");
                return None;
            }

            if (result.Data == null)
            {
                _logger.LogWarning("Response was successful but contained no data");
                return None;
            }

            _logger.LogInformation("Successfully Retrieved Enrollment for device");

            // Data is non-null at this point, and the implicit conversion wraps it as Some.
            return result.Data;
        }

        private IDisposable BeginDeviceScope(string deviceId, string orgKey) => _logger.BeginScope(new Dictionary<string, object>()
                                                                                                       {
                                                                                                           {"DeviceId", deviceId},
                                                                                                           {"OrgKey", orgKey}
                                                                                                       });

        private HttpRequestMessage BuildRequest(string deviceId, string orgKey)
        {
            // The URI is resolved first, so an invalid service URL is reported before the shared
            // secret is checked.
            var requestUri = GetEnrollmentUri(deviceId);

            var sharedSecret = GetSharedSecret();

            // The organisation key and the configured secret are sent as custom headers, not in
            // the URI.
            return new HttpRequestMessage(HttpMethod.Get, requestUri)
                   {
                       Headers =
                       {
                           {"x-org-key", orgKey},
                           {"x-app-key", sharedSecret}
                       }
                   };
        }

        private string GetSharedSecret()
        {
            var shareSecret = _configuration.SharedSecret;

            // A missing or whitespace secret makes the call fail with ArgumentException instead of
            // sending the request without it.
            if (string.IsNullOrWhiteSpace(shareSecret))
            {
                _logger.LogError("Configured Shared Secret is invalid.");
                throw new ArgumentException("Configured Shared Secret is invalid.");
            }

            return shareSecret;
        }

        private Uri GetEnrollmentUri(string deviceId)
        {
            var baseUri = _configuration.EnrollmentUri;

            if (!Uri.TryCreate(baseUri, UriKind.Absolute, out var baseEnrollmentUri))
            {
                var message = $"Enrollment service Uri '{baseUri}' is invalid.";
                _logger.LogError(message);
                throw new ArgumentException(message);
            }

            var basePath = baseEnrollmentUri.AbsolutePath;
            if (!basePath.EndsWith("/"))
                baseEnrollmentUri = new Uri(baseEnrollmentUri, "./" + basePath.Substring(basePath.LastIndexOf('/') + 1) + "/");

            if (deviceId == "." || deviceId == ".." || !Uri.TryCreate(baseEnrollmentUri, Uri.EscapeDataString(deviceId ?? ""), out var enrollmentUri) || !enrollmentUri.IsWellFormedOriginalString())
            {
                var message = $"Enrollment request Uri '{baseUri}/{deviceId}' is invalid.";
                _logger.LogError(message);
                throw new ArgumentException(message);
            }

            return enrollmentUri;
        }
    }
}
