/*
 * Exposes routes collected from connection-service controllers over HTTP under the
 * connection-service-api prefix. Initialize must run first: it stores the base address and the
 * access-rights service, and fills a static list of route bindings that every request shares.
 * GetAllWrappedRoutes lists those bindings with full URLs. HandleWrappedRoute maps a GET or POST
 * on route/... to the binding named "Method:path", turns the POST body (or the query string and
 * headers) into one JSON object, requires a non-empty user header, calls the bound function and
 * wraps its result.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Reflection;
using System.Web.Http;
using ConnectionServiceClient;
using Newtonsoft.Json.Linq;
using Server.Services;
using Web.Controllers;

namespace Web
{
    [CustomAuthorize]
    [RoutePrefix("connection-service-api")]
    public class ConnectionServiceApiWrapperController : ApiController
    {
        /// <summary>
        /// This segment sits between the controller prefix and the wrapped route name. It is used
        /// both in the catch-all route template and in the URLs that GetAllWrappedRoutes lists.
        /// </summary>
        private const string WrappedRoutesPrefix = "route";
        /// <summary>
        /// Null until Initialize runs, and replaced wholesale on each Initialize call.
        /// TryGetRouteBinding reports the null state as an error response.
        /// </summary>
        private static List<RouteBinding> _routeBindings;
        private static string _baseAddress;
        private static IAccessRightsService _accessRightsService;

        /// <summary>
        /// Each controller gets its own RouteBuilder over the same request context builder. All
        /// bindings go into one list, so if two controllers produce the same route name, the lookup
        /// later takes the first.
        /// </summary>
        public static void Initialize(IEnumerable<object> controllers, RequestContextBuilder requestContextBuilder, string baseAddress, IAccessRightsService accessRightsService)
        {
            _baseAddress = baseAddress;
            _accessRightsService = accessRightsService;
            _routeBindings = new List<RouteBinding>();
            foreach (var controller in controllers)
            {
                _routeBindings.AddRange(new RouteBuilder(requestContextBuilder).BuildAllRoutes(controller));
            }
        }

        [Route("user/unauthorizedcreate")]
        [HttpPost]
        public ApiResponse UnauthorizedCreateUser([FromBody]JObject requestData)
        {
            // Expects a body like {"request": {"users": [...], "groupIDs": [...]}}. A missing
            // groupIDs becomes an empty list, while a missing users array makes Select throw; this
            // action does not catch that.
            var request = requestData.Value<JToken>("request");
            var usernames = request.Value<JArray>("users").Select(u => u.Value<string>()).ToList();
            var groupIds = request.Value<JArray>("groupIDs")?.Select(u => u.Value<string>()).ToList() ?? new List<string>();

            // Every username in the request is created with the same group list.
            usernames.ForEach(u => _accessRightsService.CreateUser(u, groupIds));

            return ApiResponse.Successful(null, "Success", "response.success");
        }


        [Route("routes")]
        [HttpGet]
        public HttpResponseMessage GetAllWrappedRoutes()
        {
            try
            {
                // The prefix is read from this class's own RoutePrefix attribute, so the listed
                // URLs follow that attribute.
                var routePrefix = GetRoutePrefix(this);
                // Each entry pairs the stored name with a URL. For example, binding
                // "Get:users/list" with base address B becomes B +
                // "connection-service-api/route/users/list". The method prefix is dropped because
                // the HTTP verb selects it.
                var response = new JObject
                {
                    {
                        "routes", JArray.FromObject(
                            _routeBindings.Select(r =>
                                new
                                {
                                    route = r.RouteName,
                                    url = _baseAddress + routePrefix + "/" + WrappedRoutesPrefix + "/" +
                                          RemoveHttpMethodPrefix(r.RouteName)
                                })
                        )
                    }
                };
                return Request.CreateResponse(HttpStatusCode.OK, ResponseGenerator.Generate(response));
            }
            catch (Exception)
            {
                // Any failure gives a generic 500 body, including a null binding list when
                // Initialize has not run.
                return Request.CreateResponse(HttpStatusCode.InternalServerError, ErrorGenerator.Generate());
            }
        }

        private static string GetRoutePrefix(ApiController controller)
        {
            var customAttributes = Attribute.GetCustomAttribute(controller.GetType(), typeof(RoutePrefixAttribute));
            return ((RoutePrefixAttribute)customAttributes).Prefix;
        }

        private static string RemoveHttpMethodPrefix(string routeWithPrefix)
        {
            // Only the "Get:" and "Post:" prefixes are stripped, and the match is case-sensitive;
            // any other name is returned unchanged.
            if (routeWithPrefix.StartsWith("Get:"))
            {
                return routeWithPrefix.Substring("Get:".Length);
            }
            else if (routeWithPrefix.StartsWith("Post:"))
            {
                return routeWithPrefix.Substring("Post:".Length);
            }

            return routeWithPrefix;
        }



        /// <summary>
        /// The catch-all parameter lets wrappedRoute contain slashes, so route/users/list gives
        /// "users/list". GET and POST both reach this one action, and the verb is matched against
        /// the binding name afterwards.
        /// </summary>
        [Route(WrappedRoutesPrefix + "/{*wrappedRoute}")]
        [HttpPost]
        [HttpGet]
        public HttpResponseMessage HandleWrappedRoute(string wrappedRoute, object postRequestBody)
        {
            try
            {
                HttpResponseMessage failureResponse;
                // The binding lookup runs before parameter extraction, so an unknown route is
                // reported without reading the body.
                if (!TryGetRouteBinding(out var routeBinding, out failureResponse, wrappedRoute))
                {
                    return failureResponse;
                }

                JObject jsonRequestData;
                if (!TryGetRouteParameters(out jsonRequestData, out failureResponse, postRequestBody, Request))
                {
                    return failureResponse;
                }

                // The bound function receives the whole object with its data and headers. Its
                // result is nested under "response" inside the success envelope.
                var result = routeBinding.Function(jsonRequestData);

                var response = new JObject
                {
                    { "response", result }
                };

                return Request.CreateResponse(HttpStatusCode.OK, ResponseGenerator.Generate(response));
            }
            catch (Exception e)
            {
                // Unlike the other actions here, this error message carries the exception text.
                return Request.CreateResponse(HttpStatusCode.InternalServerError,
                    ErrorGenerator.Generate($"Exception occurred: {e}"));
            }
        }

        private bool TryGetRouteParameters(out JObject jsonRequestData, out HttpResponseMessage failureResponse, object postRequestBody, HttpRequestMessage request)
        {
            failureResponse = null;

            jsonRequestData = ExtractFunctionParameters(postRequestBody, request);

            // Both POST bodies and GET input must carry headers.user. A POST body with no headers
            // object makes this indexer throw, and HandleWrappedRoute's catch turns that into a
            // 500.
            var userHeader = jsonRequestData["headers"]["user"];
            if (userHeader == null)
            {
                failureResponse = Request.CreateResponse(HttpStatusCode.InternalServerError,
                    ErrorGenerator.Generate("Required header missing: 'user'"));
                return false;
            }
            // A user header that is present but empty is refused separately from one that is
            // missing.
            if (string.IsNullOrEmpty(userHeader.Value<string>()))
            {
                failureResponse = Request.CreateResponse(HttpStatusCode.InternalServerError,
                   ErrorGenerator.Generate("Required header missing: 'user', unable to convert value to a string"));
                return false;
            }

            return true;
        }

        private bool TryGetRouteBinding(out RouteBinding routeBinding, out HttpResponseMessage failureResponse, string wrappedRoute)
        {
            routeBinding = null;
            failureResponse = null;
            // The method "GET" becomes "get" and then "Get", matching the "Get:" and "Post:"
            // prefixes of the binding names; the resulting key is, for example, "Get:users/list".
            var upperCasedHttpMethod = UppercaseFirst(Request.Method.ToString().ToLower());

            var expectedRoute = $"{upperCasedHttpMethod}:{wrappedRoute}";

            if (_routeBindings == null)
            {
                failureResponse = Request.CreateResponse(HttpStatusCode.InternalServerError,
                    ErrorGenerator.Generate("Route bindings and controllers have not been initialized."));

                return false;
            }

            // The comparison is exact and case-sensitive on the full name, and the first matching
            // binding wins.
            routeBinding = _routeBindings.FirstOrDefault(b => b.RouteName.Equals(expectedRoute));
            if (routeBinding == null)
            {
                failureResponse = Request.CreateResponse(HttpStatusCode.InternalServerError,
                    ErrorGenerator.Generate($"Route not recognised: {wrappedRoute}"));

                return false;
            }

            return true;
        }

        private static JObject ExtractFunctionParameters(object requestData, HttpRequestMessage httpRequest)
        {
            // A non-null body is used as it is. Without one, as on a GET, the parameters come from
            // the query string and request headers.
            if (requestData != null)
            {
                return ExtractPostBody(requestData);
            }
            else
            {
                return ExtractGetQueryParameters(httpRequest);
            }
        }

        private static JObject ExtractPostBody(object requestData)
        {
            return JObject.FromObject(requestData);
        }

        private static JObject ExtractGetQueryParameters(HttpRequestMessage httpRequest)
        {
            // Shapes GET input like a POST body, {data: {...}, headers: {...}}, so bound functions
            // see one format. A repeated query key makes ToDictionary throw.
            return JObject.FromObject(new
            {
                data = httpRequest.GetQueryNameValuePairs().ToDictionary(pair => pair.Key, pair => pair.Value),
                headers = ExtractGetHeaders(httpRequest)
            });
        }

        /// <summary>
        /// Only the user and accesstoken headers are copied, each taking its first value if it was
        /// sent several times.
        /// </summary>
        private static Dictionary<string, string> ExtractGetHeaders(HttpRequestMessage httpRequest)
        {
            var headers = new Dictionary<string, string>();
            if (httpRequest.Headers.Contains("user"))
            {
                headers.Add("user", httpRequest.Headers.GetValues("user").First());
            }

            if (httpRequest.Headers.Contains("accesstoken"))
            {
                headers.Add("accesstoken", httpRequest.Headers.GetValues("accesstoken").First());
            }

            return headers;
        }

        private static string UppercaseFirst(string input)
        {
            // Empty input gives an empty string, so the route key becomes ":path" and matches no
            // binding.
            if (string.IsNullOrEmpty(input))
            {
                return string.Empty;
            }

            return char.ToUpper(input[0]) + input.Substring(1);
        }
    }
}
