using System.Collections.Generic;

namespace MsmProfiles
{
    public interface ISettingsHandler
    {
        string Name { get; }
        SettingsHandlerResult ApplySettings(IEnumerable<SettingsGroupContext> groups);
    }
}
