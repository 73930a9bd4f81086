using System;
using System.Security.Claims;
using ConnectionServiceClient.Models;

using static ConnectionServiceClient.Services.UserAccessTokenService;

namespace ConnectionServiceClient.Services
{
    /// <summary>
    /// Provides utility functions for Authoring and parsing user access tokens.
    /// </summary>
    public interface IUserAccessTokenService
    {
        ValidationResult Validate(string token, FeaturePermission[] requiredPermission);

        /// <summary>
        /// Retrieve the identity given the token.
        /// </summary>
        /// <param name="token">The JWT Token to extract the identity from.</param>
        /// <returns>The user identity determine by the token.</returns>
        UserIdentity GetIdentity(string token);

        /// <summary>
        /// Generate a token, given the claims identity, that can be used to request Module Access
        /// </summary>
        /// <param name="claimsIdentity">The identity of the user to generate an identity from.</param>
        /// <returns>A token describing the user with a protection timestamp as well in unix format.</returns>
        Tuple<string, long> GenerateTokenWithExpiry(ClaimsIdentity claimsIdentity);
    }
}
