/*
 * Holds a user's email, the username and domain split from it, and the token and licence key read
 * from request cookies. Its fields serialize to JSON under the attribute names.
 */
using System;
using System.Security.Claims;
using Microsoft.AspNetCore.Http;
using Newtonsoft.Json;

namespace RalmeVo
{
    public class Identity
    {
        public const string CookieLicenceKey = "licenceKey";
        public const string CookieToken = "token";

        [JsonProperty("username")] public string Username;
        [JsonProperty("domain")] public string Domain;
        [JsonProperty("email")] public string Email;
        [JsonProperty("token")] public string Token;
        [JsonProperty("licenseKey")] public string LicenseKey;

        public Identity()
        {
        }

        public Identity(ClaimsPrincipal user)
        {
            Email = user.GetEmail();
            ExtractDomainAndUsername();
        }

        /// <summary>
        /// Chains to the claims constructor first, so Email, Username and Domain are set before the
        /// cookies are read.
        /// </summary>
        public Identity(ClaimsPrincipal user, IRequestCookieCollection userCookies) : this(user)
        {
            if (userCookies == null)
                return;
            // A missing cookie leaves the field null.
            userCookies.TryGetValue(CookieToken, out Token);
            userCookies.TryGetValue(CookieLicenceKey, out LicenseKey);
        }

        private void ExtractDomainAndUsername()
        {
            // An empty email, or one without '@', leaves Username and Domain null.
            if (Email == "")
                return;
            if (Email.IndexOf('@') < 0)
                return;
            Domain = Email.Substring(Email.IndexOf('@')+1);
            Username = Email.Substring(0, Email.IndexOf('@'));
        }
    }
}
