/*
 * Uses reflection to turn each public method of a service object that carries
 * ConnectionServiceRouteAttribute into a RouteBinding. Each binding copies the route name and
 * authorization settings from the attribute. It wraps the method in a function that builds its
 * arguments from a request JObject, invokes it and converts the return value to a JObject.
 * ServerEventHeader holds the per-chunk header fields that ServerEventMessageBuilder writes.
 */
using System;
using System.Linq;
using System.Reflection;
using log4net;
using Newtonsoft.Json.Linq;

namespace ConnectionServiceClient
{
    public class RouteBuilder
    {
        private static readonly ILog Log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        private readonly RequestContextBuilder _contextBuilder;

        public RouteBuilder(RequestContextBuilder contextBuilder)
        {
            _contextBuilder = contextBuilder;
        }

        public RouteBinding[] BuildAllRoutes(object service)
        {
            var attributeType = typeof(ConnectionServiceRouteAttribute);

            return service.GetType().GetMethods()
                .Where(m => IsCustomAttr(m, attributeType))
                .ToArray()
                .Select(m => BuildSingleRoute(service, m))
                .ToArray();
        }

        private RouteBinding BuildSingleRoute(object service, MethodInfo method)
        {
            var routeName = GetRouteNameAttribute(method);
            var route = routeName.Route;
            var expectedParameters = method.GetParameters();

            var requiresAuthorization = routeName.RequiresAuthorization;
            var requiredPermission = routeName.RequiredPermissions;
            var function = BindFunction(service, method, expectedParameters);

            return new RouteBinding
            {
                RouteName = route,
                Function = function,
                RequiresAuthorization = requiresAuthorization,
                RequiredPermission = requiredPermission
            };
        }

        private static ConnectionServiceRouteAttribute GetRouteNameAttribute(MethodInfo method)
        {
            // Inherited attributes are not considered; the filter in BuildAllRoutes guarantees at
            // least one is present, so the result is not null there.
            var attributes = method.GetCustomAttributes(typeof(ConnectionServiceRouteAttribute), false);
            return attributes.FirstOrDefault() as ConnectionServiceRouteAttribute;
        }

        private Func<JObject, JObject> BindFunction(object service, MethodInfo method, ParameterInfo[] expectedParameters)
        {
            return (inputObj) =>
            {
                var result = InvokeFunction(service, method, expectedParameters, inputObj);
                return JObject.FromObject(result);
            };
        }

        private object InvokeFunction(object service, MethodInfo method, ParameterInfo[] parameters, JObject jObject)
        {
            try
            {
                // Parameterless methods skip argument building and are called with no argument
                // array.
                if (parameters.Length == 0)
                    return method.Invoke(service, null);
                
                var methodParameters = parameters.Select(p => BuildParameter(p, jObject)).ToArray();

                return method.Invoke(service, methodParameters);

            }
            catch (TargetInvocationException e)
            {
                if(e.InnerException != null)
                {
                    Log.Error($"Invocation of method {method.Name} failed with exception: {e.InnerException}");
                    // Reflection wraps the method's own exception in TargetInvocationException;
                    // rethrowing the inner one lets callers see the real failure type.
                    throw e.InnerException;
                }
                Log.Error($"Invocation of method {method.Name} failed with exception: {e}");
                throw;
            }
            catch (Exception e)
            {
                Log.Error($"Invocation of method {method.Name} failed with exception: {e}");
                throw;
            }
        }

        private object BuildParameter(ParameterInfo functionParameter, JObject request)
        {
            // A RequestContext parameter is built from the whole request, whatever its name.
            if (functionParameter.ParameterType == typeof(RequestContext))
                return _contextBuilder.Build(request);

            // Other parameters are matched by name under the request's data object, and a missing
            // data object yields null rather than throwing. For M(int id, string tag = "x") and
            // data {"id": 5}, id is 5 and tag falls back to "x", while a missing id with no
            // default throws.
            var requestProperty = request["data"]?[functionParameter.Name];
            if (requestProperty != null)
                return requestProperty.ToObject(functionParameter.ParameterType);

            if (functionParameter.HasDefaultValue)
                return functionParameter.DefaultValue;

            throw new Exception($"Expected parameter '{functionParameter.Name}' not found in request data");
        }

        private static bool IsCustomAttr(MethodInfo m, Type attributeType) => m.GetCustomAttributes(attributeType, false).Any();
    }

    public class ServerEventHeader
    {
        /// <summary>
        /// Lower-case JSON property names used when this header is serialized.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("chunk")]
        public int Chunk;

        [Newtonsoft.Json.JsonProperty("totalchunks")]
        public int TotalChunks;

        [Newtonsoft.Json.JsonProperty("messageid")]
        public string MessageId;

        [Newtonsoft.Json.JsonProperty("filterid")]
        public string FilterId;
    }
}
