/*
 * Builds the Basic authentication options that Startup adds to the OWIN pipeline. Each request's
 * credentials go to Authenticate, which reads the console settings from the running server
 * instance. It checks the user's log-viewer right and the single configured console password, then
 * returns one name claim on success or null on failure.
 */
using System.Collections.Generic;
using System.Linq;
using System.Security.Claims;
using System.Threading.Tasks;
using ApplicationDataDLL;
using CyviVik;
using Thinktecture.IdentityModel.Owin;

namespace Web
{
    public static class BasicAuthenticationOptionsGenerator
    {
        public static BasicAuthenticationOptions Generate()
        {
            return new BasicAuthenticationOptions(
                    basicRealm: "SecureApi",
                    credentialValidationFunction: Authenticate);
        }


        private static Task<IEnumerable<Claim>> Authenticate(string username, string password)
        {
            var settings = TaltetraServerInstance.TaltetraServer.ApplicationData.TaltetraSettings;
            // The settings are read on every call, so changes to them apply to the next request. A
            // failed check yields null instead of claims.
            return Task.FromResult(UserIsAuthorized(username, password, settings) ? CreateClaims(username) : null);
        }

        private static bool UserIsAuthorized(string username, string password, ApplicationDataDLL.clsTaltetraSettings settings)
        {
            var rights = settings.ConsoleAccessRights;
            var userHasFullAccess = rights.EveryonHasFullAccess;
            var configuredPassword = settings.ConsolePassword;
            // Both parts must hold: either the everyone flag is set or the user has a log-viewer
            // entry, and the password must equal the one configured password. For example, user
            // "ann" mapped to false is refused even with the right password unless the flag is
            // set.
            return (userHasFullAccess || UserCanAccessLogs(username, rights)) && password == configuredPassword;
        }

        public static bool UserCanAccessLogs(string user, clsConsoleAccessRights rights)
        {
            // A nonzero CanUseLogViewer counts as allowed. ToDictionary throws if two entries
            // share an EntityName.
            var permissions = rights.CopyOfConsoleAccessRightsList.ToDictionary(r => r.EntityName, r => r.CanUseLogViewer != 0);
            var permissionsChecker = new PermissionsChecker();
            return permissionsChecker.CanAccessLogs(user, permissions);
        }

        private static IEnumerable<Claim> CreateClaims(string username)
        {
            return new List<Claim>
            {
                new Claim("name", username)
            };
        }
    }
}
