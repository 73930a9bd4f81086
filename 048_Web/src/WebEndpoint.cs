/*
 * Starts and stops the self-hosted OWIN web app at a fixed base address. It also hands the
 * connection-service controllers to ConnectionServiceApiWrapperController with that same address,
 * so the URLs it lists point at this host.
 */
using System;
using System.Collections.Generic;
using ConnectionServiceClient;
using Microsoft.Owin.Hosting;
using Server;
using Server.Services;
using Web.Controllers;

namespace Web
{
    public class WebEndpoint : IDisposable, IWebApi
    {
        private const string BaseAddress = "http://localhost:61060/";
        private IDisposable _app;

        public void Run()
        {
           // _app is assigned only here, so Dispose expects Run to have been called first.
           _app = WebApp.Start<Startup>(url: BaseAddress);
        }

        public void WrapConnectionServiceApiControllersWithWebApis(List<object> controllers, RequestContextBuilder requestContextBuilder, IAccessRightsService accessRightsService)
        {
            ConnectionServiceApiWrapperController.Initialize(controllers, requestContextBuilder, BaseAddress, accessRightsService);
        }

        public void Dispose()
        {
            _app.Dispose();
        }
    }
}
