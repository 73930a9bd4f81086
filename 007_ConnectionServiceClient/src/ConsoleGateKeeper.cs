/*
 * Decides console access from two delegates that are evaluated on every call. CanAccessConsole is
 * true only when the full-access delegate returns false and the identity's email passes the
 * access-rights check. When everyone has full access it returns false without consulting the email
 * check.
 */
using System;
using ConnectionServiceClient.Models;

namespace ConnectionServiceClient
{
    public class ConsoleGateKeeper : IConsoleGateKeeper
    {
        private readonly Func<bool> _doesEveryoneHaveFullAccess;
        private readonly Func<string, bool> _isIdentityInAccessRights;

        public ConsoleGateKeeper(Func<bool> doesEveryoneHaveFullAccess, Func<string, bool> isIdentityInAccessRights)
        {
            _doesEveryoneHaveFullAccess = doesEveryoneHaveFullAccess;
            _isIdentityInAccessRights = isIdentityInAccessRights;
        }

        public bool CanAccessConsole(UserIdentity identity) =>
            IsConsoleAccessRightsEnabled() && _isIdentityInAccessRights(identity.Email);

        private bool IsConsoleAccessRightsEnabled() => !_doesEveryoneHaveFullAccess();
    }
}
