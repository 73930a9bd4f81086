using ConnectionServiceClient;

namespace Server.Controllers
{
    [WebApiController]
    public interface IGoogleClassroomController
    {
        ApiResponse GetBoundRoutes();

        /// <summary>
        /// Returns whether Google Classroom functionality is enabled
        /// </summary>
        bool IsGoogleClassroomEnabled();
    }
}
