// Stands in for Microsoft.AspNet.WebApi.Owin's UseWebApi: puts Web API 2's HttpServer at the end of the pipeline.
using System.Web.Http;

namespace Owin
{
    public static class WebApiAppBuilderExtensions
    {
        public static IAppBuilder UseWebApi(this IAppBuilder builder, HttpConfiguration configuration)
        {
            return builder.Use(new HttpServer(configuration));
        }
    }
}
