/*
 * Issues and checks encrypted JWT access tokens. Generation signs a claims identity with
 * HMAC-SHA256 using the injected security key, sets the license key as issuer and Audience as
 * audience, then encrypts the serialized token. Validate and GetIdentity reverse this: they
 * decrypt, validate signature, issuer, audience and lifetime, and read the NameIdentifier claim.
 * The permission check maps that claim to a console user name and asks the injected checker about
 * each required permission. Key providers are called on every use, so a changed key applies to the
 * next operation.
 */
using System;
using System.Collections.Generic;
using System.IdentityModel.Tokens.Jwt;
using System.Linq;
using System.Reflection;
using System.Security.Claims;
using System.Text;
using ConnectionServiceClient.Models;
using GarneRo.Core;
using Taltetra.Service.Roles.Models;
using log4net;
using Microsoft.IdentityModel.Tokens;

namespace ConnectionServiceClient.Services
{
    public class UserAccessTokenService : IUserAccessTokenService
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// Supplies the issuer both when signing and when validating, so a token issued under a
        /// different license key fails issuer validation.
        /// </summary>
        private readonly Func<string> _licenseKeyProvider;
        /// <summary>
        /// One key string both signs tokens and is passed to the encryption and decryption
        /// delegates.
        /// </summary>
        private readonly Func<string> _securityKeyProvider;
        /// <summary>
        /// Called as (data, key), with the security key as the second argument.
        /// </summary>
        private readonly Func<string, string, string> _encryptionProvider;
        private readonly Func<string, string, string> _decryptionProvider;
        private readonly ITimeProvider _timeProvider;
        /// <summary>
        /// Called with the console user name and one permission, and returns whether that user
        /// holds it.
        /// </summary>
        private readonly Func<string, FeaturePermission, bool> _accessRightsChecker;
        private readonly IConsoleUserSearch _consoleUserSearch;
        /// <summary>
        /// UTC Unix epoch, the base for turning the exp claim to and from seconds.
        /// </summary>
        private static readonly DateTime Epoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

        /// <summary>
        /// Added to the injected clock's UtcNow to set each new token's expiry. Tokens already
        /// issued keep their expiry when this changes.
        /// </summary>
        public TimeSpan TokenLifeTime
        {
            get
            {
                return _tokenLifeTime;
            }

            set
            {
                _tokenLifeTime = value;
                Log.InfoFormat("TokenLifeTime set to: {0}", _tokenLifeTime);
            }
        }

        private TimeSpan _tokenLifeTime = TimeSpan.FromHours(1);

        /// <summary>
        /// Written into issued tokens and the only audience accepted on validation, so changing it
        /// rejects tokens issued with the old value.
        /// </summary>
        public string Audience { get; set; } = "EdPro";

        public UserAccessTokenService(
            Func<string> licenseKeyProvider,
            Func<string> securityKeyProvider,
            Func<string, string, string> encryptionProvider,
            Func<string, string, string> decryptionProvider,
            ITimeProvider timeProvider,
            Func<string, FeaturePermission, bool> accessRightsChecker,
            IConsoleUserSearch consoleUserSearch)
        {
            _licenseKeyProvider = licenseKeyProvider;
            _securityKeyProvider = securityKeyProvider;
            _encryptionProvider = encryptionProvider;
            _decryptionProvider = decryptionProvider;
            _timeProvider = timeProvider;
            _accessRightsChecker = accessRightsChecker;
            _consoleUserSearch = consoleUserSearch;

            Log.Info("Disabling Signature Cache to conserve memory");
            // Turns off signature-provider caching on both the static default and the current
            // default factory. This setting is process-wide, not per instance.
            CryptoProviderFactory.DefaultCacheSignatureProviders = false;
            CryptoProviderFactory.Default.CacheSignatureProviders = false;
        }

        private string GetLicenseKey()
        {
            return _licenseKeyProvider();
        }

        private string GetSecurityKey()
        {
            return _securityKeyProvider();
        }

        private string EncryptString(string data)
        {
            return _encryptionProvider(data, GetSecurityKey());
        }

        private string DecryptString(string data)
        {
            return _decryptionProvider(data, GetSecurityKey());
        }

        /// <summary>
        /// Returns the encrypted token and its expiry in whole seconds since the Unix epoch.
        /// </summary>
        public Tuple<string, long> GenerateTokenWithExpiry(ClaimsIdentity claimsIdentity)
        {
            var securityTokenDescriptor = GetSecurityTokenDescriptor(claimsIdentity);
            var tokenHandler = new JwtSecurityTokenHandler();
            var token = tokenHandler.CreateToken(securityTokenDescriptor);
            var tokenString = tokenHandler.WriteToken(token);
            // ValidTo is read back from the token, so this number matches the exp claim inside it.
            // Example: an exp 7200 seconds after the epoch gives 7200.
            var expiresAtSeconds = (long)(token.ValidTo.ToUniversalTime() - Epoch).TotalSeconds;
            return new Tuple<string, long>(EncryptString(tokenString), expiresAtSeconds);
        }

        /// <summary>
        /// Returns a failure if no validated claims come back. Otherwise it checks expiry, then the
        /// name claim, then each required permission, and returns the first failure it finds.
        /// </summary>
        public ValidationResult Validate(string token, FeaturePermission[] requiredPermission)
        {
            var claims = GetClaimsForToken(token);
            if (claims == null)
            {
                return new ValidationResult
                {
                    Success = false,
                    Message = "Claims are null in access token"
                };
            }

            return ValidateClaims(claims, requiredPermission);
        }

        /// <summary>
        /// Email is empty when the token fails validation. A token that validates is expected to
        /// carry a NameIdentifier claim.
        /// </summary>
        public UserIdentity GetIdentity(string token)
        {
            var claims = GetClaimsForToken(token);
            if (claims == null)
            {
                Log.Warn("GetIdentity: No claims found for token");
            }
            return new UserIdentity
            {
                Email = claims != null ? GetNameClaim(claims) : ""
            };
        }

        private ClaimsPrincipal GetClaimsForToken(string token)
        {
            // Decryption runs outside the try, so its exceptions reach the caller instead of
            // becoming null.
            var dtoken = DecryptString(token);

            try
            {
                var tokenHandler = new JwtSecurityTokenHandler();
                var tokenValidationParameters = GetTokenValidationParameters();
                // Each listed validation failure is logged and turned into null, while other
                // exception types propagate. The handler also checks lifetime with the library's
                // default clock skew, so a token just past exp can still pass here and is then
                // rejected by IsExpired.
                var claims = tokenHandler.ValidateToken(dtoken, tokenValidationParameters, out _);
                return claims;
            }
            catch (SecurityTokenInvalidSignatureException ex)
            {
                Log.WarnFormat("GetClaimsForToken: Invalid Signature for token. Ex: {0}", ex);
            }
            catch (SecurityTokenInvalidIssuerException ex)
            {
                Log.WarnFormat("GetClaimsForToken: Invalid Issuer for token. Ex: {0}", ex);
            }
            catch (SecurityTokenInvalidAudienceException ex)
            {
                Log.WarnFormat("GetClaimsForToken: Invalid Audience for token. Ex: {0}", ex);
            }
            catch (SecurityTokenExpiredException ex)
            {
                Log.WarnFormat("GetClaimsForToken: Token expired. Ex: {0}", ex);
            }
            catch (ArgumentException ex)
            {
                Log.WarnFormat("GetClaimsForToken: Invalid Argument for token. Ex: {0}", ex);
            }
            return null;
        }

        /// <summary>
        /// Only the signing key, audience and issuer are set here; lifetime checking and clock skew
        /// keep the library defaults.
        /// </summary>
        private TokenValidationParameters GetTokenValidationParameters()
        {
            var tokenValidationParameters = new TokenValidationParameters();
            tokenValidationParameters.IssuerSigningKey = GetSymmetricSecurityKey();
            tokenValidationParameters.ValidAudiences = new[] { Audience };
            tokenValidationParameters.ValidIssuers = new[] { GetLicenseKey() };
            return tokenValidationParameters;
        }

        private SecurityTokenDescriptor GetSecurityTokenDescriptor(ClaimsIdentity claimsIdentity)
        {
            // The signing key is built from the same UTF-8 key bytes that validation uses.
            var signingCredentials = new SigningCredentials(GetSymmetricSecurityKey(), Microsoft.IdentityModel.Tokens.SecurityAlgorithms.HmacSha256Signature);
            var descriptor = new SecurityTokenDescriptor
            {
                Expires = GetTokenExpirationTime(),
                Audience = this.Audience,
                Issuer = GetLicenseKey(),
                Subject = claimsIdentity,
                SigningCredentials = signingCredentials
            };

            return descriptor;
        }

        private DateTime GetTokenExpirationTime()
        {
            // Uses the injected clock. Example: UtcNow of 10:00 with a 90-minute lifetime gives an
            // expiry of 11:30.
            return _timeProvider.UtcNow + TokenLifeTime;
        }

        private SymmetricSecurityKey GetSymmetricSecurityKey()
        {
            return new SymmetricSecurityKey(Encoding.UTF8.GetBytes(GetSecurityKey()));
        }
        
        private ValidationResult ValidateClaims(ClaimsPrincipal claims, FeaturePermission[] requiredPermission)
        {
            // Compares exp with the injected clock, which can differ from the system time used by
            // the token handler.
            if (IsExpired(claims))
            {
                Log.Warn("ValidateClaims: Access token has expired");
                return new ValidationResult
                {
                    Success = false,
                    Message = "Access token has expired"
                };
            }

            if (!HasNameClaim(claims))
            {
                Log.Warn("ValidateClaims: Name claim missing from access token");
                return new ValidationResult
                {
                    Success = false,
                    Message = "Name claim missing from access token"
                };
            }

            return HasRequiredPermissions(claims, requiredPermission);
        }

        private ValidationResult HasRequiredPermissions(
            ClaimsPrincipal claims,
            IEnumerable<FeaturePermission> requiredPermissions)
        {
            return CheckPermissionsInConsoleAccessRights(claims, requiredPermissions);
        }

        private ValidationResult CheckPermissionsInConsoleAccessRights(
            ClaimsPrincipal claims,
            IEnumerable<FeaturePermission> requiredPermissions)
        {
            // The NameIdentifier value goes to the console user search, and the name it returns is
            // what the rights checker receives.
            var userEmail = GetNameClaim(claims);
            var userName = _consoleUserSearch.FindConsoleUsername(userEmail);

            // Stops at the first permission the user lacks and names it in the message. An empty
            // list succeeds.
            foreach (var fp in requiredPermissions)
            {
                if (!_accessRightsChecker(userName, fp))
                {
                    return new ValidationResult
                    {
                        Success = false,
                        Message = $"User is missing permission in console access rights, required by route. The missing permission is {fp.ToString()}"
                    };
                }
            }

            return new ValidationResult()
            {
                Success = true,
                Message = ""
            };
        }

        private static bool HasNameClaim(ClaimsPrincipal claims)
        {
            return claims.HasClaim(c => c.Type == ClaimTypes.NameIdentifier);
        }

        private static string GetNameClaim(ClaimsPrincipal claims)
        {
            return claims.Claims.First(c => c.Type == ClaimTypes.NameIdentifier).Value;
        }

        private bool IsExpired(ClaimsPrincipal claims)
        {
            // The exp claim holds seconds since the epoch as text.
            var expires = TimeFromUnixEpoch(claims.Claims.First(c => c.Type == "exp").Value);
            var result = expires <= _timeProvider.UtcNow;
            return result;
        }

        private static DateTime TimeFromUnixEpoch(string expiryTime)
        {
            var seconds = 0L;
            // A value that won't parse leaves seconds at 0, giving the epoch itself, which
            // IsExpired then treats as expired. Example: "3600" becomes one hour after the epoch.
            long.TryParse(expiryTime, out seconds);
            return Epoch.AddSeconds(seconds);
        }

        public class ValidationResult
        {
            public bool Success = true;
            public string Message = "";
        }
    }
}
