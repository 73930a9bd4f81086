/*
 * Gates route handlers behind an access-token check. AddAuthorizationIfRequired replaces each
 * binding that requires authorization with a copy whose function first runs Authorize on the
 * incoming JObject; bindings that don't require it pass through untouched. Authorize reads
 * headers.accesstoken, resolves an identity, asks the gatekeeper whether that identity may use the
 * console, and then validates the token against the route's required permission. Any failed step
 * short-circuits into an AuthorizeOperation, whose NotAuthorized ApiResponse is returned to the
 * caller in place of the handler's result.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using ConnectionServiceClient.Models;
using ConnectionServiceClient.Services;
using log4net;
using Newtonsoft.Json.Linq;

namespace ConnectionServiceClient
{
    public class AuthorizationCheck
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod()?.DeclaringType);

        private readonly IUserAccessTokenService _userAccessTokenService;
        private readonly IConsoleGateKeeper _consoleGateKeeper;

        public AuthorizationCheck(IUserAccessTokenService userAccessTokenService, IConsoleGateKeeper consoleGateKeeper)
        {
            _userAccessTokenService = userAccessTokenService;
            _consoleGateKeeper = consoleGateKeeper;
        }
        
        /// <summary>
        /// Select is deferred, so the wrapping runs each time the returned sequence is enumerated,
        /// and each enumeration yields fresh wrapper bindings.
        /// </summary>
        public IEnumerable<RouteBinding> AddAuthorizationIfRequired(IEnumerable<RouteBinding> routes) =>
            routes.Select(r => AddAuthorizationIfRequired(r));

        private RouteBinding AddAuthorizationIfRequired(RouteBinding route)
        {
            // Bindings that need no authorization are returned as the same instance, not copied.
            if (!route.RequiresAuthorization)
                return route;

            // Every field is copied except Function, which is swapped for the guarded wrapper, so
            // route name and permission stay as declared.
            return new RouteBinding
            {
                RouteName = route.RouteName,
                Function = WrapInAuthorizationCheck(route.Function, route),
                RequiresAuthorization = route.RequiresAuthorization,
                RequiredPermission = route.RequiredPermission
            };
        }

        private Func<JObject, JObject> WrapInAuthorizationCheck(Func<JObject, JObject> boundFunction, RouteBinding binding)
        {
            // The closure captures the binding, so each call re-checks the token against that
            // route's RequiredPermission.
            return inputObj =>
            {
                var result = Authorize(binding, inputObj);

                // On failure the original handler is never invoked and the caller gets the
                // serialized ApiResponse instead.
                if(!result.Success)
                    return JObject.FromObject(result.Response);

                return boundFunction(inputObj);
            };
        }

        private AuthorizeOperation Authorize(RouteBinding binding, JObject jObject)
        {
            // The order of checks below matters: missing headers, missing token, console access,
            // then token validation. The first failure decides the message.
            var headers = jObject["headers"];
            if (headers == null)
            {
                Log.WarnFormat("No headers available for accesstoken to access route: {0}", binding.RouteName);
                return AuthorizeOperation.Failure("No access token found, missing headers for route requiring authorization");
            }

            var accessTokenObj = headers.Value<JToken>("accesstoken");
            if (accessTokenObj == null)
            {
                Log.WarnFormat("No accesstoken available to access route: {0}", binding.RouteName);
                return AuthorizeOperation.Failure("Missing access token in headers for route requiring authorization");
            }
                
            var accessToken = accessTokenObj.ToObject<string>();
            var identity = _userAccessTokenService.GetIdentity(accessToken);

            // Console access is checked before the token is validated, so a user removed from the
            // access rights is rejected with "User is no longer authorized" even if the token
            // itself is valid.
            if (!_consoleGateKeeper.CanAccessConsole(identity))
            {
                Log.WarnFormat("User: {0} not authorized to access route: {1}", identity, binding.RouteName);
                return AuthorizeOperation.Failure("User is no longer authorized");
            }

            var validationResult = _userAccessTokenService.Validate(accessToken, binding.RequiredPermission);
            if (!validationResult.Success)
            {
                // Prefers the validator's own message and uses a generic one only when that
                // message is null or empty.
                var message = string.IsNullOrEmpty(validationResult.Message)
                    ? "Invalid access token for route requiring authorization"
                    : validationResult.Message;

                Log.WarnFormat("User: {0} presenting an invalid access token for route: {1}. Returning error message: {2}",
                    identity, binding.RouteName, message);

                // Both Failure overloads end up with DefaultTranslationId. This call names it
                // explicitly.
                return AuthorizeOperation.Failure(message, ApiResponse.DefaultTranslationId);
            }

            return AuthorizeOperation.Successful();
        }
    }

    /// <summary>
    /// Result of one authorization attempt. Response is left null on success and holds a
    /// NotAuthorized ApiResponse on failure.
    /// </summary>
    class AuthorizeOperation
    {
        public bool Success;
        public ApiResponse Response;

        public static AuthorizeOperation Successful() => new AuthorizeOperation {Success = true};

        /// <summary>
        /// Failures built here always carry ResponseStatus.NotAuthorized, unlike ApiResponse's
        /// shorter Failure overloads.
        /// </summary>
        public static AuthorizeOperation Failure(string message) =>
            new AuthorizeOperation
            {
                Success = false, 
                Response = ApiResponse.Failure(ApiResponse.ResponseStatus.NotAuthorized, message)
            };

        public static AuthorizeOperation Failure(string message, string translationId) =>
            new AuthorizeOperation
            {
                Success = false,
                Response = ApiResponse.Failure(ApiResponse.ResponseStatus.NotAuthorized, message, translationId)
            };
    }
}
