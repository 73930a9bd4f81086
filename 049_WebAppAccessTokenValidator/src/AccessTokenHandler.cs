/*
 * Authenticates a request by taking a token from the Authorization header or the access_token
 * query parameter and passing it to the injected ITokenValidator. The resulting ticket carries
 * only a fixed user role claim and, when ValidateEmailClaim is on, the email read from the
 * validated principal. Any exception along the way becomes one failed result.
 */
using System;
using System.Collections.Generic;
using System.Security.Claims;
using System.Text.Encodings.Web;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using RalmeVo;
using Microsoft.AspNetCore.Authentication;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Options;

namespace WebAppAccessTokenValidator
{
    public class AccessTokenHandler : AuthenticationHandler<AccessTokenAuthOptions>
    {
        private readonly ITokenValidator _validator;
        private const string AccessTokenQueryKey = "access_token";   // this is a standard in OIDC and Github access key with a query parameter
        public AccessTokenHandler(IOptionsMonitor<AccessTokenAuthOptions> options, ILoggerFactory logger,
            UrlEncoder encoder, ISystemClock clock, ITokenValidator validator)
            : base(options, logger, encoder, clock)
        {
            _validator = validator;
        }

        protected override Task<AuthenticateResult> HandleAuthenticateAsync()
        {
            return PerformAuthenticateAsync(Request, Options);
        }

        /// <summary>
        ///     Moved off for easier testing, no need to mock the base class
        /// </summary>
        public async Task<AuthenticateResult> PerformAuthenticateAsync(HttpRequest request, AccessTokenAuthOptions options)
        {
            try
            {
                // DecodeToken runs first, so CreateAuthenticateResult only ever sees a principal
                // the validator accepted.
                var claimsPrincipal = CreateAuthenticateResult(await DecodeToken(request), options);
                return claimsPrincipal;
            }
            catch (Exception)
            {
                // An empty or malformed token and a key fetch failure all end here as a failed
                // result instead of propagating.
                return AuthenticateResult.Fail("Invalid bearer token");
            }
        }

        private static AuthenticateResult CreateAuthenticateResult(ClaimsPrincipal claims, AccessTokenAuthOptions options)
        {
            var claimsToNeeded = new List<Claim>
            {
                new Claim("role", "user")
            };
            if (options.ValidateEmailClaim)
            {
                var email = claims.GetEmail();
                // A validly signed token still fails when no email can be read from it.
                if (string.IsNullOrEmpty(email)) return AuthenticateResult.Fail("Invalid email");
                claimsToNeeded.Add(new Claim("email", email));
            }
            var claimsIdentity = new List<ClaimsIdentity>
            {
                new ClaimsIdentity(claimsToNeeded, "custom auth type", "name", "role")
            };
            var claimsPrincipal = new ClaimsPrincipal(claimsIdentity);
            var ticket = new AuthenticationTicket(claimsPrincipal, options.Scheme);
            return AuthenticateResult.Success(ticket);
        }

        private async Task<ClaimsPrincipal> DecodeToken(HttpRequest request)
        {
            var accessToken = GetTokenFromRequest(request);
            return await _validator.Validate(accessToken);
        }

        private static string GetTokenFromRequest(HttpRequest request)
        {
            // The header wins: when it is present, the query parameter is ignored, even if the
            // header holds no Bearer token.
            if (request.Headers.ContainsKey("Authorization"))
            {
                return ParseBearerToken(request.Headers["Authorization"].ToString());
            }
            if (request.Query.ContainsKey(AccessTokenQueryKey))
            {
                return request.Query[AccessTokenQueryKey];
            }
            // The empty string still goes to the validator, and any exception it raises lands in
            // the catch above.
            return string.Empty;
        }

        private static string ParseBearerToken(string bearer)
        {
            // For "Bearer abc " the group is "abc " and Trim gives "abc"; the match is
            // case-sensitive, so "bearer abc" or a header without "Bearer" yields an empty token.
            var regex = new Regex("Bearer\\s*(?'token'.*)");
            var re = regex.Match(bearer);
            var touk = re.Groups["token"].Value;
            return touk.Trim();
        }
    }
}
