/*
 * Serves the authorized policies route, returning the policy list from the policies service
 * wrapped in a success response; the request context is accepted but not read.
 */
namespace Server.Controllers
{
    using Services;
    using ConnectionServiceClient;

    public class PoliciesController
    {
        private readonly IPoliciesService _policiesService;

        public PoliciesController(IPoliciesService policiesService)
        {
            _policiesService = policiesService;
        }

        [ConnectionServiceGet("policies", RequiresAuthorization = true)]
        public ApiResponse AccessiblePolicies(RequestContext requestContext)
        {
            return ApiResponse.Successful(_policiesService.GetManagedPolicies(), "Success", "response.success");
        }
    }
}
