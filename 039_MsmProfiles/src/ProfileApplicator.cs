using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using log4net;

namespace MsmProfiles
{
    public class ProfileApplicator
    {
        private readonly IEnumerable<ISettingsHandler> _handlers;
        private readonly ISettingsProtector _protector;
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public ProfileApplicator(IEnumerable<ISettingsHandler> handlers, ISettingsProtector protector)
        {
            _handlers = handlers;
            _protector = protector;
        }

        public ApplyProfileResult OverwriteApplyProfile(Profile profile, ProfileScheme scheme)
        {
            var settingKeys = GetProfileSettingKeys(profile);
            _protector.ProtectSettings(settingKeys);
            return Apply(profile, scheme);
        }

        public ApplyProfileResult ApplyProfile(Profile profile, ProfileScheme scheme)
        {
            var settingKeys = GetProfileSettingKeys(profile);

            var lockedSettings = _protector.FilterOutUnlockedSettings(settingKeys).ToList();
            if (!lockedSettings.Any())
                return Apply(profile, scheme);

            return GenerateLockedProfileError(lockedSettings);
        }

        private static IEnumerable<string> GetProfileSettingKeys(Profile profile)
        {
            return profile?.Settings?.SelectMany(p => p?.Settings?.Select(r => $"{p.Name}:{r.Name}")
                                                 ?? new List<string>()) ?? new List<string>();
        }

        private static ApplyProfileResult GenerateLockedProfileError(IEnumerable<string> lockedSettings)
        {
            var grouped = lockedSettings
                          .Select(c => c.Substring(0, c.IndexOf(":", StringComparison.Ordinal)).Replace('-', ' '))
                          .Distinct();

            var message = $"Unable to update, settings in: \'{string.Join(",", grouped)}\' are already configured in management.example";
            Log.WarnFormat($"ApplyProfile - {message}");
            return new ApplyProfileResult
            {
                Description = message,
                Success = false
            };
        }

        private ApplyProfileResult Apply(Profile profile, ProfileScheme scheme)
        {
            var schemaCheckResult = VerifySchemaContainsDefinitionsForSettingGroupsInProfile(profile, scheme);
            if (!schemaCheckResult.Success)
                return schemaCheckResult;

            var handlerSettingsData = CreateHandlerSettingsData(profile, scheme);
            return ProcessHandlerResults(ExecuteHandlers(handlerSettingsData));
        }

        private static ApplyProfileResult ProcessHandlerResults(IEnumerable<SettingsHandlerResult> handlerResults)
        {
            var results = handlerResults.ToList();
            return results.All(r => r.Success)
                ? new ApplyProfileResult { Success = true, Description = "Success" }
                : new ApplyProfileResult
                {
                    Success = true,
                    Description =
                    $"Partially applied profile. The following setting groups were not applied due to the server version:\n{string.Join("\n", GetHandlerErrorDescriptions(results))}"
                };
        }

        private static IEnumerable<string> GetHandlerErrorDescriptions(IEnumerable<SettingsHandlerResult> handlerResults)
        {
            return handlerResults.Where(r => !r.Success).Select(r => r.Description);
        }

        private static Dictionary<string, IList<SettingsGroupContext>> CreateHandlerSettingsData(Profile profile, ProfileScheme scheme)
        {
            var all = new Dictionary<string, IList<SettingsGroupContext>>();
            foreach (var group in scheme.SettingsGroupHandlers)
            {
                var groupName = group.Key;
                var settingsGroup = GetSettingsGroupWithName(profile, groupName);
                if (settingsGroup == null)
                    continue;

                var handlerName = group.Value.Handler;
                if (!all.ContainsKey(handlerName))
                    all[handlerName] = new List<SettingsGroupContext>();

                var metadata = group.Value.Metadata;
                all[handlerName]
                    .Add(new SettingsGroupContext { Metadata = metadata, SettingsGroup = settingsGroup });
            }

            return all;
        }

        private IEnumerable<SettingsHandlerResult> ExecuteHandlers(
            IReadOnlyDictionary<string, IList<SettingsGroupContext>> handlerSettingsData)
        {
            var results = new List<SettingsHandlerResult>();
            foreach (var handler in _handlers)
            {
                if (!handlerSettingsData.ContainsKey(handler.Name))
                    continue;

                results.Add(handler.ApplySettings(handlerSettingsData[handler.Name]));
            }

            return results;
        }

        private static ProfileSettings GetSettingsGroupWithName(Profile profile, string settingsGroupName)
        {
            return profile.Settings.FirstOrDefault(g => g.Name == settingsGroupName);
        }

        private static ApplyProfileResult VerifySchemaContainsDefinitionsForSettingGroupsInProfile(
            Profile profile, ProfileScheme scheme)
        {
            foreach (var group in profile.Settings)
            {
                if (!scheme.SettingsGroupHandlers.ContainsKey(group.Name))
                {
                    Log.Error(
                        $"Profile contained settings group '{group.Name}' which the profile schema did not define a handler for.");

                    return new ApplyProfileResult
                    {
                        Success = false,
                        Description =
                            $"Profile could not be applied as settings group '{group.Name}' is not recognised."
                    };
                }
            }

            return new ApplyProfileResult { Success = true, Description = "" };
        }
    }
}
