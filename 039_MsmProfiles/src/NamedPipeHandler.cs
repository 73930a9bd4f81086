using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using log4net;

namespace MsmProfiles
{
    public class NamedPipeHandler : ISettingsHandler
    {
        public string Name { get; } = "NamedPipeCommandHandler";
        private readonly Func<string, string> _executeNamedPipeCommand;
        private readonly ISettingsRetriever _retriever;
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public NamedPipeHandler(Func<string, string> executeNamedPipeCommand, ISettingsRetriever retriever)
        {
            _executeNamedPipeCommand = executeNamedPipeCommand;
            _retriever = retriever;
        }

        public SettingsHandlerResult ApplySettings(IEnumerable<SettingsGroupContext> groupsWithMetadata)
        {
            IEnumerable<string> commands;
            try
            {
                commands = groupsWithMetadata.Select(groupWithMetadata =>
                    CreateCommandForGroup(groupWithMetadata.SettingsGroup,
                        groupWithMetadata.Metadata.ToObject<NamedPipeCommandHandlerScheme>())).ToList();
            }
            catch (NotSupportedException e)
            {
                return new SettingsHandlerResult {Success = false, Description = e.Message};
            }

            var results = commands.Select(command => _executeNamedPipeCommand.Invoke(command)).ToList();
            return new SettingsHandlerResult
            {
                Success = true,
                Description = string.Join("\n", results)
            };
        }

        private string CreateCommandForGroup(ProfileSettings settingsGroup, NamedPipeCommandHandlerScheme scheme)
        {
            var command = scheme.NamedPipeCommand;
            if (string.IsNullOrEmpty(command))
            {
                Log.Error($"Settings group '{settingsGroup.Name}' contains null or empty command.");
                throw new NotSupportedException($"Settings did not match expected format for '{settingsGroup.Name}'");
            }

            var settingsArgumentsOrdering = scheme.NamedPipeArgumentMapping?.OrderBy(x => x.NamedPipeArgumentPosition);
            if (settingsArgumentsOrdering == null)
            {
                Log.Error($"Settings group '{settingsGroup.Name}' contains no property mappings.");
                throw new NotSupportedException($"Settings did not match expected format for '{settingsGroup.Name}'");
            }

            try
            {
                var args = settingsArgumentsOrdering
                           .Select(mapping => settingsGroup
                               .GetSetting(mapping.ProfileSettingName,
                                   _retriever
                                       .GetSetting(mapping.TaltetraSettingsPropertyChain)))
                           .Select(setting => setting.Value.ToString()).ToList();

                if (args.Count == scheme.NamedPipeArgumentCount)
                    return CreatePipeCommand(command, args);

                Log.Error(
                    $"Argument count from group scheme did not match scheme specified argument count: Expected {scheme.NamedPipeArgumentCount} but mapping had {args.Count} properties defined");
                throw new NotSupportedException($"Settings did not match expected format for '{settingsGroup.Name}'");
            }
            catch (NullReferenceException)
            {
                throw new NotSupportedException(settingsGroup.Name);
            }
        }

        private static string CreatePipeCommand(string command, IEnumerable<string> args)
        {
            var startCharacter = '\u0002'; // https://www.asciihex.com/character/control/2/0x02/stx-start-text
            var argSeparator = '\u0001'; // https://www.asciihex.com/character/control/1/0x01/soh-start-of-heading
            string pipeCommand = $"{command}{startCharacter}";

            if (!args.Any())
                return pipeCommand;

            foreach (var arg in args)
            {
                pipeCommand += arg;
                pipeCommand += argSeparator;
            }

            return pipeCommand.Remove(pipeCommand.LastIndexOf(argSeparator));
        }
    }
}
