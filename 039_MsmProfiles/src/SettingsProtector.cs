using System;
using System.Collections.Generic;
using System.Linq;

namespace MsmProfiles
{
    public class SettingsProtector : ISettingsProtector
    {
        private readonly Action<IEnumerable<string>> _lockSettings;
        private readonly Func<IEnumerable<string>> _getSettings;
        private readonly object _settingsLock = new object();

        public SettingsProtector(Action<IEnumerable<string>> lockSettings, Func<IEnumerable<string>> getSettings)
        {
            _lockSettings = lockSettings;
            _getSettings = getSettings;
        }

        public void ProtectSettings(IEnumerable<string> settings)
        {
            lock (_settingsLock)
            {
                _lockSettings(settings);
            }
        }

        public IEnumerable<string> FilterOutUnlockedSettings(IEnumerable<string> settings)
        {
            lock (_settingsLock)
            {
                var existingLockedSettings = _getSettings();
                return settings.Intersect(existingLockedSettings);
            }
        }
    }
}
