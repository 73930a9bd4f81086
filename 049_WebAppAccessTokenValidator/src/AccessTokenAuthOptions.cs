/*
 * Holds the fixed scheme name and a flag that decides whether the handler requires an email claim.
 */
using Microsoft.AspNetCore.Authentication;

namespace WebAppAccessTokenValidator
{
    public class AccessTokenAuthOptions : AuthenticationSchemeOptions
    {
        public const string DefaultScheme = "custom auth"; // could be any string
        public string Scheme => DefaultScheme;
        public bool ValidateEmailClaim = true;
    }
}
