/*
 * Web API contract to set and read a group's blocked websites expiry time, with the group given by
 * its guid.
 */
using System;
using ConnectionServiceClient;

namespace Server.Controllers
{
    [WebApiController]
    public interface IBlockedWebsitesController
    {
        ApiResponse SetBlockedWebsitesExpiryTime(RequestContext context, string groupGuid, DateTime expiryTime);

        ApiResponse GetBlockedWebsitesExpiryTime(RequestContext context, string groupGuid);
    }
}
