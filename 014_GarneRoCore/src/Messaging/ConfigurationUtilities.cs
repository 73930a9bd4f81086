/*
 * Reads int and bool app settings by key and falls back to the supplied default when the key is
 * missing or its text does not parse. For example, "yes" for a bool setting yields the default,
 * because bool parsing accepts only "true" or "false" in any letter case.
 */
using System.Configuration;

namespace GarneRo.Core.Messaging
{
    public static class ConfigurationUtilities
    {
        public static int ReadIntConfig(string configKey, int defaultValue)
        {
            int value;
            if (!int.TryParse(ConfigurationManager.AppSettings[configKey], out value))
            {
                return defaultValue;
            }
            return value;
        }

        public static bool ReadBoolConfig(string configKey, bool defaultValue)
        {
            bool value;
            if (!bool.TryParse(ConfigurationManager.AppSettings[configKey], out value))
            {
                return defaultValue;
            }
            return value;
        }
    }
}
