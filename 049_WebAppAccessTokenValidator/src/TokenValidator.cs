using System;
using System.Collections.Generic;
using System.IdentityModel.Tokens.Jwt;
using System.Linq;
using System.Security.Claims;
using System.Threading.Tasks;
using Microsoft.IdentityModel.Tokens;

namespace WebAppAccessTokenValidator
{
    public class TokenValidator : ITokenValidator
    {
        /// <summary>
        ///     The signing key target (issuer) and audience for valid tokens.
        /// </summary>
        private readonly TokenValidationConfiguration _validationConfig;
        /// <summary>
        ///     This is caches the SigningKeys from the metadata endpoint config.
        /// </summary>
        private readonly ISigningKeyProvider _signingKeyProvider;

        public TokenValidator(TokenValidationConfiguration validationConfig, ISigningKeyProvider signingKeyProvider)
        {
            _validationConfig = validationConfig;
            _signingKeyProvider = signingKeyProvider;
        }

        /// <summary>
        ///     Validates someones token and returns all the claims if valid
        ///     This will get the signing key from the cache, if the cache fails (key expires) we try again by calling the endpoint again.
        /// </summary>
        public async Task<ClaimsPrincipal> Validate(string token)
        {
            try
            {
                var signingKeys = await _signingKeyProvider.GetSigningKeys();
                return ValidateAndDecode(token, signingKeys, _validationConfig.Audiences, _validationConfig.Issuer);
            }
            catch (SecurityTokenValidationException)
            {
                var signingKeys = await _signingKeyProvider.GenerateSigningKeys();
                return ValidateAndDecode(token, signingKeys, _validationConfig.Audiences, _validationConfig.Issuer);
            }
        }

        private static ClaimsPrincipal ValidateAndDecode(string jwt, IEnumerable<SecurityKey> signingKeys, IEnumerable<string> audiences, string issuer)
        {
            var validationParameters =
                new TokenValidationParameters()
                {
                    ClockSkew = TimeSpan.FromMinutes(5),
                    IssuerSigningKeys = signingKeys,
                    RequireSignedTokens = true,
                    RequireExpirationTime = true,
                    ValidateLifetime = true,
                    ValidateAudience = true,
                    ValidAudiences = audiences,
                    ValidateIssuer = true,
                    ValidIssuer = issuer
                };
            try
            {
                return new JwtSecurityTokenHandler().ValidateToken(jwt, validationParameters, out var tok);
            }
            catch (SecurityTokenValidationException e)
            {
                throw new SecurityTokenValidationException($"Token failed validation: {e.Message}");
            }
            catch (ArgumentException e)
            {
                throw new ArgumentException($"Token was invalid: {e.Message}");
            }
        }
    }
}
