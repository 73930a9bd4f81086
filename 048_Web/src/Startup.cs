/*
 * Configures the OWIN host. The web services are registered in a Unity container that Web API uses
 * to build controllers, and attribute routes are mapped. Basic authentication is added ahead of
 * Web API.
 */
using System.Web.Http;
using Owin;
using Thinktecture.IdentityModel.Owin;
using System.Net.Http.Headers;
using Unity;
using Web.Services;

namespace Web
{
    public class Startup
    {
        public void Configuration(IAppBuilder app)
        {
            var container = new UnityContainer();
            container.RegisterType<IVersionService, VersionService>();
            container.RegisterType<IClientsService, ClientsService>();
            container.RegisterType<ILogsService, LogsService>();
            container.RegisterType<IProductService, ProductService>();
            container.RegisterType<IManagedPoliciesService, ManagedPoliciesService>();

            var config = new HttpConfiguration();
            // Web API routes
            config.MapHttpAttributeRoutes();
            config.DependencyResolver = new UnityResolver(container);

            // Registered before UseWebApi so the middleware sets the user before CustomAuthorize
            // checks requests; reversing the order would leave requests unauthenticated.
            app.UseBasicAuthentication(BasicAuthenticationOptionsGenerator.Generate());

            app.UseWebApi(config);
        }
    }
}
