/*
 * Matches a signed-in user name against console access-rights entries, accepting either the bare
 * name or the name carrying the configured cloud domain. Every lookup strips that domain first and
 * prefers the stripped form when an entry exists for it, falling back to the name as given.
 */
using System;
using System.Linq;
using ApplicationDataDLL;
using GarneRo.Core;

namespace Client
{
    public class ConsoleUserSearch : IConsoleUserSearch
    {
        private readonly clsConsoleAccessRights _accessRights;
        private readonly clsTaltetraSettings _taltetraSettings;

        public ConsoleUserSearch(clsConsoleAccessRights accessRights, clsTaltetraSettings taltetraSettings)
        {
            _accessRights = accessRights;
            _taltetraSettings = taltetraSettings;
        }

        public string CloudAccessRightsDomain => "@" + _taltetraSettings.CloudConfiguration.ConsoleAccessRightsDomain.Trim('@');

        public bool IsExistingUser(string fullyQualifiedUser)
        {
            var qualifiedUserWithDomainStripped = StripDomainNameFromUser(fullyQualifiedUser);

            return IsExistingConsoleAccessRightsUser(qualifiedUserWithDomainStripped) ||
                   IsExistingConsoleAccessRightsUser(fullyQualifiedUser);
        }

        public string FindConsoleUsername(string fullyQualifiedUser)
        {
            var qualifiedUserWithDomainStripped = StripDomainNameFromUser(fullyQualifiedUser);
            // Returns the full name even when it matches no entry, so this does not test
            // existence; IsExistingUser does that.
            return IsExistingConsoleAccessRightsUser(qualifiedUserWithDomainStripped)
                   ? qualifiedUserWithDomainStripped
                   : fullyQualifiedUser;
        }

        public object FindAccessRights(string fullyQualifiedUser)
        {
            var username = FindConsoleUsername(fullyQualifiedUser).ToLower();
            return _accessRights.FirstOrDefault(
                a => a.EntityName.ToLower() == username);
        }

        private string StripDomainNameFromUser(string fullyQualifiedUser)
        {
            // The search ignores case and removes the first occurrence wherever it sits: "u1@DOM"
            // becomes "u1", and a name without the domain comes back unchanged.
            var index = 
              fullyQualifiedUser.IndexOf(CloudAccessRightsDomain,
                  StringComparison.InvariantCultureIgnoreCase);
            
            return index == -1 
              ? fullyQualifiedUser
              : fullyQualifiedUser.Remove(index, CloudAccessRightsDomain.Length);
        }

        private bool IsExistingConsoleAccessRightsUser(string accessingUser)
        {
            // Both sides are lower-cased, so matching ignores case; every EntityName must be
            // non-null or ToLower throws.
            var lowerCaseAccessingUser = accessingUser.ToLower();
            return _accessRights.Any(a =>
                a.EntityName.ToLower() == lowerCaseAccessingUser);
        }
    }
}
