// Stands in for Thinktecture.IdentityModel.Owin.BasicAuthentication (not served): its options, the
// UseBasicAuthentication extension and the middleware. A request carrying "Authorization: Basic ..." is
// checked with the options' credential validation function; claims it returns become the request's principal.
// A 401 answer gets the Basic challenge with the options' realm.
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Security.Claims;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using Thinktecture.IdentityModel.Owin;

namespace Thinktecture.IdentityModel.Owin
{
    public delegate Task<IEnumerable<Claim>> CredentialValidationFunction(string id, string secret);

    public class BasicAuthenticationOptions
    {
        public BasicAuthenticationOptions(string basicRealm, CredentialValidationFunction credentialValidationFunction)
        {
            Realm = basicRealm;
            CredentialValidationFunction = credentialValidationFunction;
        }

        public string Realm { get; }

        public CredentialValidationFunction CredentialValidationFunction { get; }
    }

    public class BasicAuthenticationHandler : DelegatingHandler
    {
        private readonly BasicAuthenticationOptions _options;

        public BasicAuthenticationHandler(BasicAuthenticationOptions options)
        {
            _options = options;
        }

        protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            var authorization = request.Headers.Authorization;
            if (authorization != null && string.Equals(authorization.Scheme, "Basic", StringComparison.OrdinalIgnoreCase) && authorization.Parameter != null)
            {
                var claims = await Validate(authorization.Parameter);
                if (claims != null)
                    request.GetRequestContext().Principal = new ClaimsPrincipal(new ClaimsIdentity(claims, "Basic"));
            }

            var response = await base.SendAsync(request, cancellationToken);
            if (response.StatusCode == HttpStatusCode.Unauthorized)
                response.Headers.WwwAuthenticate.Add(new AuthenticationHeaderValue("Basic", "realm=\"" + _options.Realm + "\""));
            return response;
        }

        private Task<IEnumerable<Claim>> Validate(string parameter)
        {
            string pair;
            try { pair = Encoding.UTF8.GetString(Convert.FromBase64String(parameter)); }
            catch (FormatException) { return Task.FromResult<IEnumerable<Claim>>(null); }
            var colon = pair.IndexOf(':');
            if (colon < 0)
                return Task.FromResult<IEnumerable<Claim>>(null);
            return _options.CredentialValidationFunction(pair.Substring(0, colon), pair.Substring(colon + 1));
        }
    }
}

namespace Owin
{
    public static class BasicAuthenticationExtensions
    {
        public static IAppBuilder UseBasicAuthentication(this IAppBuilder app, BasicAuthenticationOptions options)
        {
            return app.Use(new BasicAuthenticationHandler(options));
        }
    }
}
