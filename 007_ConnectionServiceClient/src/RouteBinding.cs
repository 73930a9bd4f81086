/*
 * Describes one route: its name, the JSON-in, JSON-out function that serves it, and whether it
 * needs authorization and with which permissions. BuildUnauthorized makes a route that needs
 * neither, with an empty permission array rather than null.
 */
using Newtonsoft.Json.Linq;
using System;
using ConnectionServiceClient.Services;

namespace ConnectionServiceClient
{
    public class RouteBinding
    {
        public string RouteName;
        public bool RequiresAuthorization;
        public Func<JObject, JObject> Function;
        public FeaturePermission[] RequiredPermission;

        public static RouteBinding BuildUnauthorized(string name, Func<JObject, JObject> function)
        {
            return new RouteBinding
            {
                RouteName = name,
                Function = function,
                RequiresAuthorization = false,
                RequiredPermission = new FeaturePermission[] { }
            };
        }
    }
}
