using System.Linq;

namespace MsmProfiles
{
    public static class ProfileSettingsExtensions
    {
        public static ProfileSetting GetSetting(this ProfileSettings settings, string name, object defaultValue)
        {
            var existingSetting = settings.Settings.FirstOrDefault(s => s.Name == name);
            if (existingSetting != null)
                return existingSetting;

            return new ProfileSetting {Name = name, Value = defaultValue, Locked = false};
        }
    }
}
