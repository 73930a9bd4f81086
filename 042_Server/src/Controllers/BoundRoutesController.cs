/*
 * Exposes a single GET "routes" endpoint that returns the bound routes from the injected service,
 * wrapped in a successful ApiResponse.
 */
using log4net;
using System.Reflection;
using ConnectionServiceClient;
using ConnectionServiceClient.Services;

namespace Server.Controllers
{
    public class BoundRoutesController
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private readonly IBoundRoutesService _boundRoutesService;

        public BoundRoutesController(IBoundRoutesService boundRoutesService)
        {
            _boundRoutesService = boundRoutesService;
        }

        /// <summary>
        /// RequiresAuthorization = false, so callers need not be authorized. Each call is logged at
        /// Info.
        /// </summary>
        [ConnectionServiceGet("routes", RequiresAuthorization = false)]
        public ApiResponse GetBoundRoutes()
        {
            Log.Info("Get Bound Routes");

            var boundRoutes = _boundRoutesService.GetBoundRoutes();
            var response = ApiResponse.Successful(boundRoutes);

            return response;
        }
    }
}
