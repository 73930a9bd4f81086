/*
 * Extension methods that read a user's email, display name and identity provider from the claims
 * of a ClaimsPrincipal. Every lookup goes through a first-match search on the claim type, and a
 * null principal or a missing claim yields an empty string rather than null.
 */
using System;
using System.Linq;
using System.Security.Claims;

namespace RalmeVo
{
    public static class ClaimsPrincipleExtensions
    {
        public const string AzureEmailAddressPropertyName = "preferred_username";
        public const string EmailAddressSchemaPropertyName = "http://schemas.xmlsoap.org/ws/2005/05/identity/claims/emailaddress";
        public const string GivenNameProperty = "http://schemas.xmlsoap.org/ws/2005/05/identity/claims/givenname";
        public const string SurnameProperty = "http://schemas.xmlsoap.org/ws/2005/05/identity/claims/surname";

        /// <summary>
        /// Tries three claim types in a fixed order and returns the first non-empty value; if none
        /// is found, the result is the empty string from the last lookup.
        /// </summary>
        public static string GetEmail(this ClaimsPrincipal principal)

        {
            var email = principal.GetClaimProperty(AzureEmailAddressPropertyName);
            if (!string.IsNullOrEmpty(email))
                return email; 

            email = principal.GetClaimProperty(EmailAddressSchemaPropertyName);
            if (!string.IsNullOrEmpty(email))
                return email;

            email = principal.GetClaimProperty("email");
            if (!string.IsNullOrEmpty(email))
                return email;

            return email;
        }

        /// <summary>
        /// Exact, case-sensitive match on the claim type; only the first matching claim counts.
        /// </summary>
        public static string GetClaimProperty(this ClaimsPrincipal principal, string propertyName)
            => principal?.Claims?.FirstOrDefault(claim => claim.Type == propertyName)?.Value??"";

        public static string Name(this ClaimsPrincipal principal)
        {
            // A non-empty "name" claim wins. Otherwise the given name and surname are joined with
            // a space, so with neither present the result is a single space, not empty.
            var name = principal.GetProperty("name");
            if (!string.IsNullOrEmpty(name))
                return name;

            var firstName = principal.GetProperty(GivenNameProperty);
            var surname = principal.GetProperty(SurnameProperty);
            return $"{firstName} {surname}";
        }

        public static bool IsGoogleUser(this ClaimsPrincipal principal)
        {
            // Matches any claim type containing "identityprovider" and uses only the first one
            // found. The value must equal "Google" exactly. Unlike the lookups above, this
            // dereferences Claims without a null check.
            var claim = principal.Claims.FirstOrDefault(c => c.Type.Contains("identityprovider"));
            return claim != null && claim.Value == "Google";
        }

        public static string GetProperty(this ClaimsPrincipal principal, string propertyName)
            => principal?.Claims?.FirstOrDefault(claim => claim.Type == propertyName)?.Value ?? "";
    }
}
