/*
 * Reports whether the .NET Framework 4 Release value in the 32-bit HKLM registry view reaches a
 * fixed threshold; a missing key or value counts as not installed.
 */
using Microsoft.Win32;

namespace EduPro.Client
{
    public class DotNetVersion
    {
        private const string DotNetFrameworkKey = @"SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\";

        private const string DotNetRelease = "Release";

        public static bool IsDotNet46Installed()
        {
            using (var ndp4Key = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32).OpenSubKey(DotNetFrameworkKey))
            {
                if (ndp4Key != null && ndp4Key.GetValue(DotNetRelease) != null)
                    return CheckFor46PlusVersion((int) ndp4Key.GetValue(DotNetRelease));
            }
            return false;
        }

        private static bool CheckFor46PlusVersion(int releaseKey)
        {
            // The comparison is inclusive: 393295 returns true and 393294 returns false.
            return releaseKey >= 393295;
        }
    }
}
