/*
 * Two authorized GET endpoints at root-level paths act on the running server's connection-service
 * client. One calls its toggle method and the other its disconnect method. Each replies with a
 * success envelope naming the action, or with a generic 500 error if the server call throws.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using ConnectionServiceClient;
using CyviVik;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Server;

namespace Web.Controllers
{
    [CustomAuthorize]
    public class ConnectionController : ApiController
    {
        /// <summary>
        /// The ~/ prefix makes the route absolute, so it ignores any controller route prefix.
        /// </summary>
        [HttpGet]
        [Route("~/connect-to-connection-service")]
        public HttpResponseMessage Connect()
        {
            try
            {
                var server = TaltetraServerInstance.TaltetraServer;
                server.ToggleConnectionServiceClient();
                var response = new JObject { { "Action", "Connect" } };
                // The reply says "Connect" whatever state the toggle leaves behind; only an
                // exception changes it.
                return Request.CreateResponse(HttpStatusCode.OK, ResponseGenerator.Generate(response));
            }
            catch (Exception)
            {
                return Request.CreateResponse(HttpStatusCode.InternalServerError, ErrorGenerator.Generate());
            }
        }

        [HttpGet]
        [Route("~/disconnect-from-connection-service")]
        public HttpResponseMessage Disconnect()
        {
            try
            {
                var server = TaltetraServerInstance.TaltetraServer;
                server.DisconnectFromConnectionService();
                var response = new JObject { { "Action", "Disconnect" } };
                return Request.CreateResponse(HttpStatusCode.OK, ResponseGenerator.Generate(response));
            }
            catch (Exception)
            {
                return Request.CreateResponse(HttpStatusCode.InternalServerError, ErrorGenerator.Generate());
            }
        }

    }
}
