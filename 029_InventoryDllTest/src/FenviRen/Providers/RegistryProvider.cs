using System;
using Microsoft.Win32;

namespace FenviRen.Providers
{
    /// <summary>
    /// Reads the local machine's registry in its 64-bit view (or the view the caller names).
    /// </summary>
    public static class RegistryProvider
    {
        public enum RegWow64Options
        {
            None = 0,
            KEY_WOW64_64KEY = 0x0100,
            KEY_WOW64_32KEY = 0x0200
        }

        public static RegistryKey OpenSubKey(RegistryKey parentKey, string subKeyName, RegWow64Options options)
        {
            RegistryView view = options == RegWow64Options.KEY_WOW64_64KEY ? RegistryView.Registry64
                : options == RegWow64Options.KEY_WOW64_32KEY ? RegistryView.Registry32 : RegistryView.Default;
            RegistryHive hive = parentKey.Name == Registry.CurrentUser.Name ? RegistryHive.CurrentUser
                : parentKey.Name == Registry.Users.Name ? RegistryHive.Users
                : parentKey.Name == Registry.ClassesRoot.Name ? RegistryHive.ClassesRoot : RegistryHive.LocalMachine;
            return RegistryKey.OpenBaseKey(hive, view).OpenSubKey(subKeyName);
        }

        public static RegistryKey GetRegistryKey(string subKeyName)
        {
            return OpenSubKey(Registry.LocalMachine, subKeyName, RegWow64Options.KEY_WOW64_64KEY);
        }

        public static bool RetrieveRegistryValue<T>(string subKeyName, string valueName, out T value, T defaultValue)
        {
            value = defaultValue;
            using (RegistryKey key = GetRegistryKey(subKeyName))
            {
                object raw = key == null ? null : key.GetValue(valueName);
                if (raw == null)
                    return false;
                value = (T)Convert.ChangeType(raw, typeof(T));
                return true;
            }
        }
    }
}
