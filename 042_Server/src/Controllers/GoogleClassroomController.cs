/*
 * Reports whether Google Classroom integration is switched on, reading one flag from the shared
 * settings. The flag is served both as an authorized GET endpoint and as a direct method that
 * GroupManagementController calls through the interface.
 */
using ApplicationDataDLL;
using ConnectionServiceClient;

namespace Server.Controllers
{
    public class GoogleClassroomController : IGoogleClassroomController
    {
        private readonly clsTaltetraSettings _settings;

        public GoogleClassroomController(clsTaltetraSettings settings)
        {
            _settings = settings;
        }

        [ConnectionServiceGet("google-classroom/enabled", RequiresAuthorization = true)]
        public ApiResponse GetBoundRoutes()
        {
            return ApiResponse.Successful(_settings.CloudGoogleClassroomEnabled, "Success", "response.success");
        }

        public bool IsGoogleClassroomEnabled()
        {
            return _settings.CloudGoogleClassroomEnabled;
        }
    }
}
