/*
 * Decorates route bindings so each call logs the route name at Info level to
 * ConnectionServiceLogger before running the original function. Name, authorization flag and
 * required permission are copied unchanged.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Taltetra.Device;
using log4net;
using Newtonsoft.Json.Linq;

namespace ConnectionServiceClient.Requests
{
    public class RouteLogger
    {
        private static readonly ILog ConnectionServiceLog = LogManager.GetLogger("ConnectionServiceLogger");

        public IEnumerable<RouteBinding> AddLogging(IEnumerable<RouteBinding> routes)
        {
            // Select defers the work, so enumerating the result twice yields two separate sets of
            // wrappers over the same functions.
            return routes.Select(route => new RouteBinding
            {
                RouteName = route.RouteName,
                Function = WrapWithLogging(route.Function, route),
                RequiresAuthorization = route.RequiresAuthorization,
                RequiredPermission = route.RequiredPermission
            });
        }

        /// <summary>
        /// The binding is captured only for its RouteName, which is read when the route runs rather
        /// than when it is wrapped.
        /// </summary>
        private Func<JObject, JObject> WrapWithLogging(Func<JObject, JObject> boundFunction, RouteBinding binding)
        {
            return inputObj =>
            {
                ConnectionServiceLog.Info("Executing action for route: " + binding.RouteName);
                return boundFunction(inputObj);
            };
        }
    }
}
