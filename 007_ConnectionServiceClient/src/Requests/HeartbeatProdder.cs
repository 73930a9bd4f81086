/*
 * Maps each route binding to a copy whose function sits inside a pass-through delegate. Name,
 * authorization flag and required permission are copied unchanged.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Taltetra.Device;
using Newtonsoft.Json.Linq;

namespace ConnectionServiceClient.Requests
{
    public class HeartbeatProdder
    {
        public IEnumerable<RouteBinding> AddProdder(IEnumerable<RouteBinding> routes)
        {
            // Select is lazy, so the copies and wrappers are built again each time the result is
            // enumerated.
            return routes.Select(route => new RouteBinding
            {
                RouteName = route.RouteName,
                Function = WrapWithHeartbeatProdder(route.Function),
                RequiresAuthorization = route.RequiresAuthorization,
                RequiredPermission = route.RequiredPermission
            });
        }

        private Func<JObject, JObject> WrapWithHeartbeatProdder(Func<JObject, JObject> boundFunction)
        {
            // The wrapper passes the input to the bound function and returns that function's
            // result unchanged.
            return inputObj =>
            {
                return boundFunction(inputObj);
            };
        }
    }
}
