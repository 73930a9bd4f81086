/*
 * Raises the FEATURE_BROWSER_EMULATION registry value for a given executable so that its embedded
 * browser control renders as the installed Internet Explorer. The public method reads the
 * installed IE major version from HKLM and scales it to the emulation format (major × 1000, at
 * least 7000). It then reads the executable's current emulation value and writes the new one only
 * when it is higher. Missing registry keys are logged and treated as zero or skipped rather than
 * thrown.
 */
using System;
using System.Reflection;
using System.Resources;
using Microsoft.Win32;

namespace EduPro.Client
{
    /// <summary>
    /// Utility class to make the WinForms browser control emulate the latest version of IE.
    /// </summary>
    public class BrowserEmulation
    {
        private static readonly log4net.ILog Log = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        
        private const string BrowserEmulationRegistryKey = @"SOFTWARE\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION";
        private const string InternetExplorerRegistryKey = @"SOFTWARE\Microsoft\Internet Explorer";

        /// <summary>
        /// These are named values for OpenSubKey's writable flag, so the calls below read as read
        /// or write intent.
        /// </summary>
        private const bool ReadOnly = false;
        private const bool Writable = true;
        /// <summary>
        /// Use this function to make the webbrowser control emulate the latest version of the IE based on 
        /// user's currently installed IE version. This function does not work in design mode.
        /// </summary>
        /// <param name="exeFilename">The executable name.</param>
        public static void SetWinformsBrowserToLatestInternetExplorer(string exeFilename)
        {
            // The installed IE version comes out already scaled, for example 11000 for IE 11.
            int internetExplorerVersionAvailable = ReadInternetExplorerVersionAvailable();
            int browserEmulationVersion = ReadBrowserEmulationVersion(exeFilename);

            // The value is only ever raised. A stored value equal to or above the installed one is
            // left alone, so installed 11000 against stored 11001 writes nothing.
            if (internetExplorerVersionAvailable > browserEmulationVersion)
            {
                SetBrowserEmulation(exeFilename, internetExplorerVersionAvailable);
            }
        }

        /// <summary>
        /// Latest IE version is 7 or the IE version currently installed.
        /// </summary>
        /// <returns></returns>
        private static int ReadInternetExplorerVersionAvailable()
        {
            IeVersion ieVersion = ReadInternetExplorerVersion();
            Log.InfoFormat("Latest IE version read as: {0}", ieVersion);

            // Scales the major version to the emulation code and enforces a floor. A major of 11
            // gives 11000, while an unreadable version (major 0) gives 7000.
            return Math.Max(ieVersion.MajorVersion*1000, 7000);
        }

        private static int ReadBrowserEmulationVersion(string exeFilename)
        {
            using (var key = Registry.LocalMachine.OpenSubKey(BrowserEmulationRegistryKey, ReadOnly))
            {
                // A missing key reads as 0, which makes any available version greater, so
                // SetBrowserEmulation will still try to write.
                if (key == null)
                {
                    Log.WarnFormat("Cannot find registry setting for '{0}'.", BrowserEmulationRegistryKey);
                    return 0;
                }
                // An executable with no entry under the key also reads as 0.
                var browserEmulationVersion = (int)(key.GetValue(exeFilename) ?? 0);
                Log.InfoFormat("Current browser emulation version for '{0}' : {1}",exeFilename, browserEmulationVersion);
                return browserEmulationVersion;
            }
        }

        private static void SetBrowserEmulation(string exeFilename, int ieVersion)
        {
            // The key is opened for write access. If it does not exist, the method logs and
            // returns without creating it.
            using (var key = Registry.LocalMachine.OpenSubKey(BrowserEmulationRegistryKey, Writable))
            {
                if (key == null)
                {
                    Log.WarnFormat("Cannot find registry setting for '{0}'. Cannot set the WinForms browser emulation value to latest IE version.", BrowserEmulationRegistryKey);
                    return;
                }
                Log.InfoFormat("Set Winforms browser emulation value to: {0} for '{1}'", ieVersion, exeFilename);
                // The value is stored as a DWORD named after the executable, the same name that
                // ReadBrowserEmulationVersion looks up.
                key.SetValue(exeFilename, ieVersion, RegistryValueKind.DWord);
            }
        }

        private static IeVersion ReadInternetExplorerVersion()
        {
            using (var key = Registry.LocalMachine.OpenSubKey(InternetExplorerRegistryKey, false))
            {
                if (key == null)
                {
                    // With no IE key, both strings are empty and MajorVersion comes out as 0.
                    return new IeVersion();
                }
                var version = (string)key.GetValue("version");
                var svcVersion = (string)key.GetValue("svcVersion");
                return new IeVersion(version, svcVersion);
            }
        }
    }
}
