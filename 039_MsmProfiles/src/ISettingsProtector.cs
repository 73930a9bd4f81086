using System.Collections.Generic;

namespace MsmProfiles
{
    public interface ISettingsProtector
    {
        void ProtectSettings(IEnumerable<string> settings);
        IEnumerable<string> FilterOutUnlockedSettings(IEnumerable<string> settings);
    }
}
