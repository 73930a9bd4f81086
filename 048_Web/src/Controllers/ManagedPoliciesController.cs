/*
 * Serves the managed policy list at /managedpolicies to authorized callers. The list comes from
 * the IManagedPoliciesService that Unity injects and is returned with its count in the success
 * envelope.
 */
using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Web.Models;
using Web.Services;

namespace Web.Controllers
{
    [CustomAuthorize]
    [Route("~/managedpolicies")]
    public class ManagedPoliciesController : ApiController
    {
        private readonly IManagedPoliciesService _managedPoliciesService;

        /// <summary>
        /// Supplied through UnityResolver, which Startup configures to map this interface to
        /// ManagedPoliciesService.
        /// </summary>
        public ManagedPoliciesController(IManagedPoliciesService managedPoliciesService)
        {
            _managedPoliciesService = managedPoliciesService;
        }

        public HttpResponseMessage Get()
        {
            try
            {
                // The policies are materialized once, so the count and the array come from the
                // same enumeration.
                var managedPolicies = _managedPoliciesService.GetManagedPolicies().ToList();
                var response = new JObject { { "total", managedPolicies.Count }, { "managedpolicies", JArray.FromObject(managedPolicies)} };
                return Request.CreateResponse(HttpStatusCode.OK, ResponseGenerator.Generate(response));
            }
            catch (Exception)
            {
                return Request.CreateResponse(HttpStatusCode.InternalServerError, ErrorGenerator.Generate());
            }
        }

    }
}
