/*
 * Derives a user's import username from the district credentials and email, following the
 * preference in CleverDataOptions, then swaps in a custom mapping if one exists. The mapping
 * function runs once in the constructor, so this instance never sees later changes to it. Each
 * preference falls back to the other source when the preferred one is blank; if both are blank,
 * the result is an empty string.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using Clever;
using log4net;
using ServerApp.Clever.Controllers;

namespace Server.CleverService
{
    public class UsernameCalculator
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public readonly CleverDataOptions CleverDataOptions;
        private readonly IReadOnlyDictionary<string, string> _usernameMap;

        public UsernameCalculator(CleverDataOptions cleverDataOptions)
        {
            CleverDataOptions = cleverDataOptions;
            _usernameMap = cleverDataOptions.CustomUserMapping();
        }

        public string ExtractUsername(UserCredentials userCredentials, string email)
        {
            var username = ExtractUsernameAccordingToPreference(userCredentials, email);
            
            return MapIfNecessary(username);
        }

        /// <summary>
        /// Case sensitivity of the lookup follows the supplied dictionary; the builder's map
        /// ignores case. Usernames coming from ExtractUsername are never null, because blank
        /// sources yield "".
        /// </summary>
        public string MapIfNecessary(string username)
        {
            if (_usernameMap.ContainsKey(username))
            {
                var mappedUsername = _usernameMap[username];
                Log.InfoFormat("Using SIS import custom mapping. Map: '{0}' -> '{1}' ", username, mappedUsername);
                return mappedUsername;
            }

            return username;
        }
        
        private string ExtractUsernameAccordingToPreference(UserCredentials userCredentials, string email)
        {
            switch (CleverDataOptions.UsernameMappingPreference)
            {
                case CleverUsernamePreference.PreferDistrictUsername:
                    return ExtractUsernamePreferringDistrictUsername(userCredentials, email);
                
                case CleverUsernamePreference.PreferEmail:
                    return ExtractUsernamePreferringEmail(userCredentials, email);
                
                default:
                    // Any preference other than the two handled throws, so a new enum member needs
                    // its own case here.
                    throw new ArgumentOutOfRangeException();
            }
        }

        private string ExtractUsernamePreferringDistrictUsername(UserCredentials userCredentials, string email)
        {
            var username = ExtractUsernameFromCredentials(userCredentials);
            if (string.IsNullOrWhiteSpace(username))
            {
                username = ExtractUsernameFromEmail(email);
            }

            return username;
        }

        private string ExtractUsernamePreferringEmail(UserCredentials userCredentials, string email)
        {
            var username = ExtractUsernameFromEmail(email);
            if (string.IsNullOrWhiteSpace(username))
            {
                username = ExtractUsernameFromCredentials(userCredentials);
            }

            return username;
        }

        /// <summary>
        /// Missing, empty or whitespace credentials give "", which both callers treat as absent and
        /// fall back from.
        /// </summary>
        private string ExtractUsernameFromCredentials(UserCredentials credentials)
        {
            if (string.IsNullOrWhiteSpace(credentials?.DistrictUsername))
            {
                return "";
            }

            return credentials.DistrictUsername;
        }

        private string ExtractUsernameFromEmail(string email)
        {
            if (string.IsNullOrWhiteSpace(email))
            {
                return "";
            }

            // Keeps the text before the first '@', and uses an address without '@' whole. So
            // "@x.org" gives "", which then triggers the fallback.
            var atIndex = email.IndexOf("@", StringComparison.Ordinal);
            return email.Substring(0, atIndex != -1 ? atIndex : email.Length);
        }
    }
}
