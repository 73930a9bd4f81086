/*
 * Web API contract to set and read a group's allowed websites expiry time, with the group given by
 * its guid.
 */
using System;
using ConnectionServiceClient;

namespace Server.Controllers
{
    [WebApiController]
    public interface IAllowedWebsitesController
    {
        ApiResponse SetAllowedWebsitesExpiryTime(RequestContext context, string groupGuid, DateTime expiryTime);

        ApiResponse GetAllowedWebsitesExpiryTime(RequestContext context,string groupGuid);
    }
}
