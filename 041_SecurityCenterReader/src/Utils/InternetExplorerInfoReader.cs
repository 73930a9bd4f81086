/*
 * Reads Internet Explorer's version and install directory from the local machine registry into a
 * Product. ReadInfo only adds log entries around GetMSInternetExplorerInfo. That method opens the
 * Internet Explorer key and, when the key exists, fills names, vendor, version and install
 * directory through the helper methods. The returned Product is never null; when the key is
 * missing it comes back with none of these fields set.
 */
using System;
using Microsoft.Win32;
using SecurityCenterReader.Files;
using SecurityCenterReader.Xml;

namespace SecurityCenterReader.Utils
{
    public class InternetExplorerInfoReader
    {
        private const string MSInternetExplorerSubKey = @"SOFTWARE\Microsoft\Internet Explorer";

        private const string MSInternetExplorerPathKey = @"SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\IEXPLORE.EXE";

        private const string MSVendorName = "Microsoft Corporation";

        private const string MSIExploreProductName  = "Internet Explorer";

        private const string MSIExploreValuePath    = "x86AppPath";

        private const string MSIExploreValueVersion = "svcVersion";

        private const string MSIExploreValueVersion2 = "Version";

        private const string MSIExploreSubKeyMain   = "Main";

        public Product ReadInfo(Data securityCenterResult)
        {
            string infoStart = string.Format("{0}Retrieving Internet Explorer information from Windows Registry", Environment.NewLine);
            LogFunctions.AddLogEntry(securityCenterResult, infoStart);
            var iexplore = GetMSInternetExplorerInfo();
            infoStart = string.Format("{0} Retrieved Internet Explorer information from Windows Registry", Environment.NewLine);
            LogFunctions.AddLogEntry(securityCenterResult, infoStart);
            return iexplore;
        }

        private Product GetMSInternetExplorerInfo()
        {
            Product result = new Product();
            using (RegistryKey msIexploreKey = Registry.LocalMachine.OpenSubKey(MSInternetExplorerSubKey))
            {
                if (msIexploreKey != null)
                {
                    // The lists and WebBrowser are created only in this branch, so they stay null
                    // when Internet Explorer's key is absent.
                    result.VendorNames = new System.Collections.Generic.List<string>();
                    result.VendorNames.Add(MSVendorName);
                    result.Names = new System.Collections.Generic.List<string>();
                    result.Names.Add(MSIExploreProductName);
                    result.GetInstallDir = new System.Collections.Generic.List<string>();
                    result.WebBrowser = new WebBrowser();
                    result.WebBrowser.IsCertCompliant = -1;
                    result.Version = GetMsIexploreVersionString(msIexploreKey);
                    result.GetInstallDir.Add(GetMsIExploreInstallDir(msIexploreKey));
                }
            }

            return result;
        }

        private string GetMsIexploreVersionString(RegistryKey key)
        {
            string result = string.Empty;
            // svcVersion is tried first and Version only when svcVersion is absent; a non-string
            // value becomes null through the as cast, and if both are missing the empty string is
            // returned.
            object value = key.GetValue(MSIExploreValueVersion);
            value = value == null ? key.GetValue(MSIExploreValueVersion2) : value;
            if (value != null)
            {
                result = value as string;
            }

            return result;
        }

        private string GetMsIexplorePathFromAppPathsKey()
        {
            string result = string.Empty;
            using (RegistryKey msIexploreAppPathKey = Registry.LocalMachine.OpenSubKey(MSInternetExplorerPathKey))
            {
                if (msIexploreAppPathKey != null)
                {
                    // Reads the key's default value; a key without one, or with a non-string one,
                    // gives null.
                    result = msIexploreAppPathKey.GetValue(string.Empty) as string;
                }           
            }

            return result;
        }

        private string GetMsIExploreInstallDir(RegistryKey key)
        {
            string result = string.Empty;
            // Without a Main subkey the install directory is the empty string, even when the App
            // Paths key holds a path.
            RegistryKey mainSubKey = key.OpenSubKey(MSIExploreSubKeyMain);
            if (mainSubKey != null)
            {

                // Internet explorer install directory is determined by checking the string
                // stored in the value x86AppPath from the Main subkey.
                // If value not in the key this value is determined by using the path determined 
                // from the application key.
                object value = mainSubKey.GetValue(MSIExploreValuePath);
                // The fallback returns the empty string, not null, when the App Paths key is
                // missing, so result then stays empty.
                value = value == null ? GetMsIexplorePathFromAppPathsKey() : value;
                if (value != null)
                {
                    result = value as string;
                }
            }

            return result;
        }
    }
}
