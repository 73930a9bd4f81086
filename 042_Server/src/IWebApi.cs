/*
 * Wraps connection-service API controllers as web APIs, using a request context builder and the
 * access rights service.
 */
using System.Collections.Generic;
using ConnectionServiceClient;
using Server.Services;

namespace Server
{
    public interface IWebApi
    {
        void WrapConnectionServiceApiControllersWithWebApis(List<object> controllers, RequestContextBuilder requestContextBuilder, IAccessRightsService accessRightsService);
    }
}
