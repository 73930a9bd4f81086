/*
 * Receives legacy server requests from the device client, looks up a route binding by the
 * request's name, runs it and posts the reply. The constructor builds a name-to-binding table from
 * every controller's routes, which are passed through authorization and logging steps, then lets
 * explicitly supplied bindings add to or override it, and registers each name. Each request's
 * parameters arrive as Base64 gzip JSON. They are unpacked and handed to the binding, and the
 * result or exception is wrapped with metadata and sent to the success or error reply URL.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Threading.Tasks;
using ConnectionServiceClient.Requests;
using ConnectionServiceClient.Services;
using Taltetra.Api.Device.Models;
using Taltetra.Device.Client;
using Taltetra.Device.Client.Actors;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ConnectionServiceClient
{
    public class EdProLegacyRequestActor : IActor, IUseLegacyRequests
    {
        private readonly ILogger<EdProLegacyRequestActor> _logger;
        /// <summary>
        /// Keyed by route name; filled once in the constructor and only read afterwards.
        /// </summary>
        private readonly Dictionary<string, RouteBinding> _bindingLookup;

        public EdProLegacyRequestActor(
            IUserAccessTokenService userAccessTokenService,
            IConsoleGateKeeper consoleGateKeeper,
            IBoundRoutesService routesService,
            RequestContextBuilder requestContext,
            List<object> controllers,
            List<RouteBinding> bindings,
            ILogger<EdProLegacyRequestActor> logger)
        {
            _logger = logger;
            var builder = new RouteBuilder(requestContext);
            var authorizationCheck = new AuthorizationCheck(userAccessTokenService, consoleGateKeeper);
            var routeLogger = new RouteLogger();
            // Each controller's routes go through the authorization step and then the logging
            // step; ToDictionary throws ArgumentException if two of them share a route name.
            _bindingLookup = controllers
                .SelectMany(controller =>
                {
                    var r = builder.BuildAllRoutes(controller);
                    r = authorizationCheck.AddAuthorizationIfRequired(r).ToArray();
                    r = routeLogger.AddLogging(r).ToArray();
                    return r;
                })
                .ToDictionary(b => b.RouteName, b => b);

            // The indexer is used rather than Add, so a name a controller already produced is
            // replaced instead of throwing.
            foreach (var binding in bindings)
            {
                _bindingLookup[binding.RouteName] = binding;
            }

            // Runs after the explicit bindings are merged, so their names are registered too.
            RegisterAllBoundRoutes(routesService);
        }

        private void RegisterAllBoundRoutes(IBoundRoutesService routesService)
        {
            foreach (var key in _bindingLookup.Keys)
            {
                routesService.RegisterRoute(key);
            }
        }

        public string Name => "EdPro Legacy Request Actor";

        public Task Start()
        {
            return Task.CompletedTask;
        }

        /// <summary>
        /// Each call adds another handler, so calling it twice for the same client would handle
        /// every request twice.
        /// </summary>
        public Task Initialise(IDeviceIdentity deviceIdentity, ILegacyDeviceApiClient legacyApi, ILegacyRequestClient eventsApiClient)
        {
            eventsApiClient.LegacyServerRequest += async (sender, args) =>
            {
                // The handler is in effect async void; this catch logs failures from decoding,
                // lookup or sending, which would otherwise escape with nothing to observe them.
                try
                {
                    await HandleLegacyServerRequest(deviceIdentity, legacyApi, args);
                }
                catch (Exception e)
                {
                    _logger.LogError(
                        $"{deviceIdentity.DeviceId} : Incoming request '${args.Request}' threw an exception: ${e}");
                }
            };

            return Task.CompletedTask;
        }

        private async Task HandleLegacyServerRequest(IDeviceIdentity deviceIdentity, ILegacyDeviceApiClient legacyApi,
            LegacyServerRequestEventArgs args)
        {
            _logger.LogDebug($"{deviceIdentity.DeviceId} Request - {args.Request}");
            var properties = BuildRequestProperties(args);
            // Unknown request names are only logged; no reply is sent to either URL.
            if (_bindingLookup.TryGetValue(properties.Request, out var binding))
            {
                // Decoding runs outside UseBindingToGetResponse's try, so a malformed params value
                // reaches the outer catch and no reply is sent.
                var messageContent = Decompress(args.Request["params"].Value<JToken>());
                var response = UseBindingToGetResponse(properties, binding, messageContent);
                var result = await legacyApi.SendRequestResponse(deviceIdentity, properties.CorrelationId, response);
                _logger.LogInformation(result
                    ? $"{deviceIdentity.DeviceId} - Sent transactionId (" + args.TransactionId + ") response successfully."
                    : $"{deviceIdentity.DeviceId} - Failed to send transactionId (" + args.TransactionId + ") response");
            }
            else
            {
                _logger.LogError($"{deviceIdentity.DeviceId} : {properties.Request} - Found no binding");
            }
        }

        /// <summary>
        /// Expects a Base64 string of gzip-compressed UTF-8 JSON whose top level is an object;
        /// JObject.Parse throws otherwise.
        /// </summary>
        private static JObject Decompress(JToken compressed)
        {
            var bytes = Convert.FromBase64String(compressed.ToString());
            var restored = DecompressBytes(bytes);
            var request = JObject.Parse(System.Text.Encoding.UTF8.GetString(restored));
            return request;
        }

        private static byte[] DecompressBytes(byte[] data)
        {
            using (var compressedStream = new MemoryStream(data))
            using (var zipStream = new GZipStream(compressedStream, CompressionMode.Decompress))
            using (var resultStream = new MemoryStream())
            {
                zipStream.CopyTo(resultStream);
                return resultStream.ToArray();
            }
        }

        /// <summary>
        /// An exception from the binding function becomes a reply to the error URL, with the
        /// exception serialized under "Exception". Success puts the result under "Result" and goes
        /// to the OK URL. Both bodies are compact JSON.
        /// </summary>
        private LegacyResponseModel UseBindingToGetResponse(RequestProperties properties, RouteBinding binding,
            JObject request)
        {
            try
            {
                var result = binding.Function(request);
                var content = BuildResponseContent(properties, "Result", result);
                return new LegacyResponseModel
                {
                    ReplyUrl = properties.OkReplyUrl,
                    Response = content.ToString(Formatting.None)
                };
            }
            catch (Exception ex)
            {
                var content = BuildResponseContent(properties, "Exception", JObject.FromObject(ex));
                return new LegacyResponseModel
                {
                    ReplyUrl = properties.ErrorReplyUrl,
                    Response = content.ToString(Formatting.None)
                };
            }
        }

        /// <summary>
        /// Reads okReplyUrl, errorReplyUrl and edProRequest from the request object and pairs them
        /// with the event's transaction id.
        /// </summary>
        private static RequestProperties BuildRequestProperties(LegacyServerRequestEventArgs args)
        {
            var request = args.Request;
            return new RequestProperties(
                request["okReplyUrl"].Value<string>(),
                request["errorReplyUrl"].Value<string>(),
                request["edProRequest"].Value<string>(),
                args.TransactionId
            );
        }

        private JObject BuildResponseContent(RequestProperties properties, string resultKey, JObject result)
        {
            // Example: request "GetUsers" with correlation id "t1" and result {"a":1} gives
            // {"Metadata":{"RequestResponse":"GetUsers","RequestId":"t1"},"Result":{"a":1}}.
            var v1Metadata = BuildMetadata(properties.Request, properties.CorrelationId);
            return new JObject
            {
                {"Metadata", v1Metadata},
                {resultKey, result}
            };
        }

        private JObject BuildMetadata(string request, string correlationId)
        {
            return new JObject
            {
                {"RequestResponse", request ?? ""},
                {"RequestId", correlationId},
            };
        }
    }
}
