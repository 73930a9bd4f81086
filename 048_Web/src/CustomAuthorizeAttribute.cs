/*
 * Keeps the base rule that requires an authenticated user, but answers refusals with 401 and the
 * JSON error body used by the controllers.
 */
using System.Net;
using System.Net.Http;
using System.Web.Http;
using System.Web.Http.Controllers;

namespace Web
{
    public class CustomAuthorizeAttribute : AuthorizeAttribute
    {
        protected override void HandleUnauthorizedRequest(HttpActionContext actionContext)
        {
            actionContext.Response = actionContext.Request.CreateResponse(HttpStatusCode.Unauthorized, ErrorGenerator.Generate("Unauthorized"));
        }
    }
}
