/*
 * Matches a user name against the console access rights list, accepting either the bare name or
 * the name with the configured cloud domain attached. The domain suffix is removed first and the
 * bare name is checked first, so a user entered with or without the domain finds the same entry.
 */
using System;
using ApplicationDataDLL;
using GarneRo.Core;

namespace Server.Services
{
    public class ConsoleUserSearch : IConsoleUserSearch
    {
        public ConsoleUserSearch(clsConsoleAccessRights accessRights, clsTaltetraSettings taltetraSettings)
        {
            _accessRights = accessRights;
            _taltetraSettings = taltetraSettings;
        }

        public string CloudAccessRightsDomain => "@" + _taltetraSettings.CloudConfiguration.ConsoleAccessRightsDomain.Trim('@');

        public bool IsExistingUser(string fullyQualifiedUser)
        {
            var justTheUser = StripDomainNameFromUser(fullyQualifiedUser);

            return IsExistingConsoleAccessRightsUser(justTheUser) || IsExistingConsoleAccessRightsUser(fullyQualifiedUser);
        }

        public string FindConsoleUsername(string fullyQualifiedUser)
        {
            var justTheUser = StripDomainNameFromUser(fullyQualifiedUser);

            return IsExistingConsoleAccessRightsUser(justTheUser) ? justTheUser : fullyQualifiedUser;
        }

        public object FindAccessRights(string fullyQualifiedUser)
        {
            var username = FindConsoleUsername(fullyQualifiedUser).ToLower();
            // Case-insensitive match; returns null when no entry has that name.
            return _accessRights.FirstOrDefault(a => a.EntityName.ToLower() == username);
        }

        private string StripDomainNameFromUser(string fullyQualifiedUser)
        {
            // The search ignores case, and the first occurrence is removed wherever it appears:
            // u@d becomes u, a name without the domain comes back unchanged, and a null name
            // throws.
            var domainIndex = fullyQualifiedUser.IndexOf(CloudAccessRightsDomain, StringComparison.InvariantCultureIgnoreCase);

            return domainIndex == -1 ? fullyQualifiedUser : fullyQualifiedUser.Remove(domainIndex, CloudAccessRightsDomain.Length);
        }
        private bool IsExistingConsoleAccessRightsUser(string accessingUser)
        {
            var lowerCaseAccessingUser = accessingUser.ToLowerInvariant();
            return _accessRights.Any(a => a.EntityName.ToLowerInvariant() == lowerCaseAccessingUser);
        }

        private readonly clsConsoleAccessRights _accessRights;
        private readonly clsTaltetraSettings _taltetraSettings;
    }
}
