/*
 * Issues access tokens for console users. The gatekeeper decides whether the identity may enter,
 * and a refusal returns an unauthorized failure. An accepted identity is turned into a claims
 * identity and passed to the token service, whose token and expiry go back in the response.
 */
using ConnectionServiceClient;
using ConnectionServiceClient.Models;
using ConnectionServiceClient.Services;
using log4net;
using Server.Models;
using System.Collections.Generic;
using System.Reflection;
using System.Security.Claims;

namespace Server.Controllers
{
    public class UserAccessController
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private readonly IUserAccessTokenService _tokenService;
        private readonly ConsoleGateKeeper _consoleGateKeeper;

        public UserAccessController(IUserAccessTokenService tokenService, ConsoleGateKeeper consoleGateKeeper)
        {
            _consoleGateKeeper = consoleGateKeeper;
            _tokenService = tokenService;
        }

        /// <summary>
        /// Open without authorization, since callers have no token until this call succeeds.
        /// </summary>
        [ConnectionServicePost("user/authorize", RequiresAuthorization = false)]
        public ApiResponse AuthorizeUser(UserIdentity identity)
        {
            if (!_consoleGateKeeper.CanAccessConsole(identity))
            {
                Log.InfoFormat("AuthorizeUser: failed to authorize identity. Email: {0}", identity.Email);
                return ApiResponse.Failure("Error authorizing user: User is not authorized", "ed-pro.errors.user-access.unauthorized");
            }

            Log.InfoFormat("AuthorizeUser: authorized identity. Email: {0}", identity.Email);
            var tokenData = _tokenService.GenerateTokenWithExpiry(GetClaimsIdentityForIdentity(identity));
            // Item1 of the returned tuple is read as the token and Item2 as its expiry.
            return ApiResponse.Successful(new UserAccessAuthorizeChallengeResponse { Token = tokenData.Item1, Expiry = tokenData.Item2 }, "Success", "response.success");
        }

        private static ClaimsIdentity GetClaimsIdentityForIdentity(UserIdentity identity)
        {
            // The email is the only claim, stored as the name identifier.
            List<Claim> claims = new List<Claim>() { new Claim(ClaimTypes.NameIdentifier, identity.Email) };
            return new ClaimsIdentity(claims);
        }
    }
}
