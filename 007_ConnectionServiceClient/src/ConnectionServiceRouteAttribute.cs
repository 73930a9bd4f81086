/*
 * Attributes that mark a method as a connection-service route, with its route name, whether it
 * needs authorization and the permissions it needs. The Get and Post variants always require
 * authorization and prefix the route with the verb. For example, "users" becomes "Get:users" or
 * "Post:users".
 */
using System;

namespace ConnectionServiceClient
{
    [AttributeUsage(AttributeTargets.Method)]
    public class ConnectionServiceRouteAttribute : Attribute {

        public string Route;
        public bool RequiresAuthorization;
        /// <summary>
        /// Defaults to an empty array, so a route with no listed permissions has a non-null, empty
        /// set.
        /// </summary>
        public FeaturePermission[] RequiredPermissions = new FeaturePermission[0];

        public ConnectionServiceRouteAttribute(string route, bool requiresAuthorization = true) {
            Route = route;
            RequiresAuthorization = requiresAuthorization;
        }
    }

    [AttributeUsage(AttributeTargets.Method)]
    public class ConnectionServiceGetAttribute : ConnectionServiceRouteAttribute
    {
        public ConnectionServiceGetAttribute(string route) : base(route, true)
        {
            // The base constructor stores the bare route first, and this assignment then replaces
            // it with the prefixed form.
            Route = $"Get:{route}";
        }
    }

    [AttributeUsage(AttributeTargets.Method)]
    public class ConnectionServicePostAttribute : ConnectionServiceRouteAttribute
    {
        public ConnectionServicePostAttribute(string route) : base(route, true)
        {
            Route = $"Post:{route}";
        }
    }
}
