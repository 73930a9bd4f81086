/*
 * Stores the sensitive-user list posted to settings/sensitive-users in the server settings, and
 * calls the supplied callback only when the stored list actually changes.
 */
namespace Server.Controllers
{
    using System;
    using ApplicationDataDLL;
    using SharedDataModels;
    using System.Collections.Generic;
    using System.Linq;
    using ConnectionServiceClient;

    public class SensitiveUsersController
    {
        private clsTaltetraSettings ServerSettings { get; }
        private Action SettingsChanged { get; }

        public SensitiveUsersController(clsTaltetraSettings serverSettings, Action settingsChanged)
        {
            ServerSettings = serverSettings;
            SettingsChanged = settingsChanged;
        }

        [ConnectionServicePost("settings/sensitive-users", RequiresAuthorization = true)]
        public SharedDataModels.ApiResponse SetSensitiveUsers(List<string> sensitiveUsers)
        {
            var sensitiveUsersToSet = GenerateFullUserListFromInput(sensitiveUsers);

            // SequenceEqual compares order as well as content, so resending the same names in
            // another order still counts as a change and fires SettingsChanged.
            if (!ServerSettings.SensitiveUsers.SequenceEqual(sensitiveUsersToSet))
            {
                ServerSettings.SensitiveUsers = sensitiveUsersToSet;
                SettingsChanged();
            }

            return SharedDataModels.ApiResponse.Successful(null, "Success");
        }

        /// <summary>
        /// Keeps every input entry and appends a bare name for each entry that contains the
        /// configured cloud domain. For example, with domain d, the input [u1@d, u2] becomes [u1@d,
        /// u2, u1].
        /// </summary>
        private List<string> GenerateFullUserListFromInput(List<string> inputList)
        {
            var usersListWithConsoleAccessRightsDomainStripped =
                FindUsersWithCloudDomainInList(inputList);

            return inputList.Concat(usersListWithConsoleAccessRightsDomainStripped).ToList();
        }

        private IEnumerable<string> FindUsersWithCloudDomainInList(IEnumerable<string> inputList)
        {
            string configuredDomain = ServerSettings.CloudConfiguration.ConsoleAccessRightsDomain;

            // With no domain configured nothing is appended, and the input is stored as given.
            if (configuredDomain == "")
            {
                IEnumerable<string> emptyList = new List<string>();
                return emptyList;
            }

            // Matching is a substring test on the whole entry, and the bare name is the text
            // before its first '@'.
            var matchedNames = inputList
                .Where(user => user.Contains(configuredDomain))
                .Select(entry => entry.Split('@').First());

            return matchedNames;
        }
    }
}
