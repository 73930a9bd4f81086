/*
 * Creates a ConsoleUserSearch from the application data's settings, reading them on each Build
 * call so every search sees the settings as they are at that moment.
 */
using ApplicationDataDLL;
using GarneRo.Core;

namespace Client
{
    public class ConsoleUserSearchFactory : IConsoleUserSearchFactory
    {
        private IApplicationData ApplicationData { get; }

        public ConsoleUserSearchFactory(IApplicationData applicationData)
        {
            ApplicationData = applicationData;
        }

        public IConsoleUserSearch Build()
        {
            return new ConsoleUserSearch(ApplicationData.TaltetraSettings.ConsoleAccessRights,
                ApplicationData.TaltetraSettings);
        }
    }
}
