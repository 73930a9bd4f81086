/*
 * Serves the users-with-captures route, which returns the users with captures for the requesting
 * user as reported by the user aggregator service. The route needs authorization and the
 * AccessSupportAssist permission.
 */
namespace Server.Controllers
{
    using System;
    using System.Collections.Concurrent;
    using System.Net.Http;
    using System.Reflection;
    using ApplicationDataDLL;
    using Server.ClientRequests;
    using Server.Services;
    using SharedDataModels;
    using Newtonsoft.Json.Linq;
    using log4net;
    using GarneRo.Core;
    using GarneRo.Core.Messaging.Models;
    using ConnectionServiceClient;
    using ApiResponse = ConnectionServiceClient.ApiResponse;

    public class UserController
    {
        private static readonly ILog Log =
            LogManager.GetLogger(MethodInfo.GetCurrentMethod().DeclaringType);

        private IUserAggregatorService UserAggregator { get; }

        public UserController(IUserAggregatorService userAggregator)
        {
            UserAggregator = userAggregator;
        }

        [ConnectionServiceGet("users-with-captures", RequiresAuthorization = true, RequiredPermissions = new[] {FeaturePermission.AccessSupportAssist})]
        public ApiResponse UsersWithCaptures(RequestContext context)
        {
            // Any exception from the aggregator is logged at Info level with its full text and
            // turned into a failure response, so the caller always gets an ApiResponse instead of
            // an exception.
            try
            {
                return ApiResponse.Successful(UserAggregator.UsersWithCaptures(context.User), "Success", "response.success");
            }
            catch (Exception e)
            {
                Log.Info($"Failed to retrieve users with captures: {e}");
                return ApiResponse.Failure("Failed to retrieve users with captures.", "ed-pro.errors.captures.failed-to-retrieve-captures");
            }
        }
    }
}
