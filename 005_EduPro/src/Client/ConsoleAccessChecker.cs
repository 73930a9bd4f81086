/*
 * Decides whether the current console user may reach a named group, granting access outright when
 * everyone has full access.
 */
using ApplicationDataDLL;
using System;
using System.Linq;

namespace Client
{
    public static class ConsoleAccessChecker
    {
        public static bool CurrentUserHasAccessToGroup(clsConsoleAccessRights settings, string groupName)
        {
            try
            {
                if (settings.EveryonHasFullAccess)
                    return true;

                var allowableGroups = settings.MyAppliedConsoleAccessRights.GroupsConsoleCanAccess;
                // Names are compared with ==, so matching is exact and case-sensitive; null
                // entries are skipped.
                return allowableGroups.Any(g => g != null && g.GroupName == groupName);
            }
            catch (NullReferenceException)
            {
                // A null anywhere in the settings chain, including settings itself, denies access
                // instead of throwing.
                return false;
            }
        }
    }
}
