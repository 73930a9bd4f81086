/*
 * Configures Windows Error Reporting local crash dumps for a named executable, based on a dump
 * count read from the registry. A positive count writes the count, a fixed dump folder and the
 * dump type under the executable's LocalDumps key. A count of zero, a negative count or a value
 * that cannot be read removes that key and deletes the dump folder. Registry and directory access
 * go through virtual methods so a subclass can replace them. Each of those methods logs and
 * swallows its own failures and returns 0.
 */
using log4net;
using Microsoft.Win32;
using System;
using System.IO;
using System.Reflection;

namespace Client.DumpFiles
{
    public class DumpFileCreationController : IDumpFileCreationController
    {
        private static readonly ILog Log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

        public void HandleExe(string executableName)
        {
            var dumpCount = GetNumberOfDumpsToKeep();
            if (dumpCount > 0)
            {
                SetRegistryValue(RegistryHive.LocalMachine,
                    @"SOFTWARE\Microsoft\Windows\Windows Error Reporting\LocalDumps\" + executableName, "DumpCount", dumpCount);
                SetRegistryValue(RegistryHive.LocalMachine,
                    @"SOFTWARE\Microsoft\Windows\Windows Error Reporting\LocalDumps\" + executableName, "DumpFolder", @"C:\ProgramData\Taltetra\GarneRo\Dumps");
                // DumpType 2 is the Windows Error Reporting setting for a full memory dump.
                SetRegistryValue(RegistryHive.LocalMachine,
                    @"SOFTWARE\Microsoft\Windows\Windows Error Reporting\LocalDumps\" + executableName, "DumpType", 2);
            }
            else
            {
                // This removes the whole subtree for the executable, so all three values set above
                // disappear together.
                DeleteRegistrySubKey(RegistryHive.LocalMachine,
                    @"SOFTWARE\Microsoft\Windows\Windows Error Reporting\LocalDumps", executableName);
                DeleteDirectoryIfExists(@"C:\ProgramData\Taltetra\GarneRo\Dumps");
            }
        }

        internal int GetNumberOfDumpsToKeep()
        {
            try
            {
                // The count is read through the explicit WOW6432Node path of the vendor key, while
                // the dump settings are written through the 64-bit registry view.
                var value = GetRegistryValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\WOW6432Node\\Taltetra Solutions Ltd\\TaltetraV3",
                    "NumberOfDumpFilesToKeep",
                    null);
                if (value == null)
                {
                    return 0;
                }
                else
                {
                    // The stored value is converted through ToString, so a numeric string such as
                    // "5" works as well as a DWORD. A non-numeric value throws, is logged, and
                    // yields 0.
                    return int.Parse(value.ToString());
                }
            }
            catch (Exception e)
            {
                Log.Info("Exception finding dumps to keep: " + e.Message);
            }
            return 0;
        }

        private int DeleteDirectoryIfExists(string path)
        {
            if (DirectoryExists(path))
            {
                DeleteDirectory(path);
            }
            return 0;
        }

        public virtual int SetRegistryValue(RegistryHive hive, string key, string valueName, object value)
        {
            try
            {
                // The Registry64 view keeps these writes out of WOW6432Node redirection, even in a
                // 32-bit process on a 64-bit system.
                var baseKey = RegistryKey.OpenBaseKey(hive, RegistryView.Registry64);
                var subKey = baseKey.OpenSubKey(key, true);
                if (subKey == null)
                {
                    // A missing key is created here, along with any missing parent keys.
                    subKey = baseKey.CreateSubKey(key, true);
                }
                subKey.SetValue(valueName, value);
            }
            catch (Exception e)
            {
                Log.Info("Exception setting registry value " + key + " - " + valueName + " : " + e.Message);
            }
            return 0;
        }

        public virtual object GetRegistryValue(string key, string valueName, object defaultValue)
        {
            return Registry.GetValue(key, valueName, defaultValue);
        }

        public virtual int DeleteRegistrySubKey(RegistryHive hive, string key, string subKey)
        {
            try
            {
                var baseKey = RegistryKey.OpenBaseKey(hive, RegistryView.Registry64);
                // If the parent key does not exist, OpenSubKey returns null and the resulting
                // exception is logged. The false argument means a missing subkey is not treated as
                // an error.
                baseKey.OpenSubKey(key, true).DeleteSubKeyTree(subKey, false);
            }
            catch (Exception e)
            {
                Log.Info("Exception deleting registry tree for " + subKey + " : " + e.Message);
            }
            return 0;
        }

        public virtual bool DirectoryExists(string path)
        {
            return Directory.Exists(path);
        }

        public virtual int DeleteDirectory(string path)
        {
            try
            {
                Directory.Delete(path, true);
            }
            catch (Exception e)
            {
                Log.Info("Exception deleting folder " + path + " : " + e.Message);
            }
            return 0;
        }
    }
}
