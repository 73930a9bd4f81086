using System.Collections.Generic;

namespace ConnectionServiceClient.Services
{
    /// <summary>
    /// Represents a stateful parent that tracks bound routes.
    /// </summary>
    public interface IBoundRoutesService
    {
        /// <summary>
        /// Register a route that has been allocated.
        /// </summary>
        /// <param name="route">The route name to register.</param>
        void RegisterRoute(string route);

        /// <summary>
        /// Retrieve all bound routes currently actively registered.
        /// </summary>
        /// <returns>The set of routes.</returns>
        HashSet<string> GetBoundRoutes();

        /// <summary>
        /// Release a route that has been unbound.
        /// </summary>
        /// <param name="route">The route to release.</param>
        void ReleaseRoute(string route);
    }
}
