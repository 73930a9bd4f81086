/*
 * Handles the manage/logon route, which asks the logon service to log the given clients on with
 * one shared set of parameters, after checking that the caller may reach every listed client.
 */
namespace Server.Controllers
{
    using log4net;
    using Server.Services;
    using SharedDataModels.RemoteLogon;
    using ConnectionServiceClient;

    public class LogOnController
    {
        private ILogOnService Service { get; }
        private IAccessRightsService AccessRights { get; }

        public LogOnController(ILogOnService service, IAccessRightsService accessRights)
        {
            Service = service;
            AccessRights = accessRights;
        }

        [ConnectionServicePost("manage/logon",
            RequiresAuthorization = true,
            RequiredPermissions = new[] { FeaturePermission.ManageAllClients })]
        public ApiResponse LogIn(RequestContext context, ClientDetails[] clients, LogonParameters logonParameters)
        {
            // Checked for the whole array before any logon starts, so a single inaccessible client
            // refuses the entire request.
            if (!AccessRights.CanAccessClients(context, clients))
            {
                return ApiResponse.Failure("Not authorized", "ed-pro.errors.common.not-authorized");
            }
            foreach (var client in clients)
            {
                // Clients are processed one after another and no result from LogOn is inspected,
                // so the reply after the loop is always success.
                Service.LogOn(client, logonParameters);
            }

            return ApiResponse.Successful(null, "Success", "response.success");
        }
    }
}
