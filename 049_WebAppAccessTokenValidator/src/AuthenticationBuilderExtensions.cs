/*
 * Registers AccessTokenHandler under AccessTokenAuthOptions.DefaultScheme, so callers use that
 * same constant for their default authenticate and challenge schemes.
 */
using System;
using Microsoft.AspNetCore.Authentication;

namespace WebAppAccessTokenValidator
{
    public static class AuthenticationBuilderExtensions
    {
        /// <summary>
        /// Adds AccessTokenHandler to token authenticate calls
        /// </summary>
        /// <example>
        ///     var builder = services.AddAuthentication(options =>
        ///         {
        ///             options.DefaultAuthenticateScheme = AccessTokenAuthOptions.DefaultScheme;
        ///             options.DefaultChallengeScheme = AccessTokenAuthOptions.DefaultScheme;
        ///         });
        ///         builder.AddAccessTokenAuth(option => option.ValidateEmailClaim = false);
        /// </example>
        public static AuthenticationBuilder AddAccessTokenAuth(this AuthenticationBuilder builder, Action<AccessTokenAuthOptions> configureOptions)
        {
            // A null delegate is rejected at startup; pass an empty lambda to keep the default
            // options.
            if (configureOptions == null)
            {
                throw new ArgumentNullException(nameof(configureOptions));
            }
            return builder.AddScheme<AccessTokenAuthOptions, AccessTokenHandler>(AccessTokenAuthOptions.DefaultScheme, configureOptions);
        }
    }
}
