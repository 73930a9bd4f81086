/*
 * Fills a caller-supplied Product with Windows Defender status read through the WMI search from
 * the Defender namespace under root. GetWindowsDefenderStatus first queries MSFT_MpComputerStatus.
 * Only if that yields at least one instance does it set default names, copy the status into the
 * Antivirus and Antispyware parts, and then query MSFT_MpThreat for the threat list. The mapping
 * methods check the product and result objects and create the Antivirus and Antispyware parts when
 * they are missing. The threat mapping therefore relies on the status mapping having run first.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using SecurityCenterReader.SecurityCenterWmi;
using SecurityCenterReader.Xml;
using SecurityCenterReader.WmiClass;

namespace SecurityCenterReader.Utils 
{
    /// <summary> 
    /// A class to retrieve Windows Defeneder Products information from
    /// ROOT\Microsoft\Windows\Defender WMI classes
    /// </summary>
    public class WindowsDefenderInfoReader
    {
        private const string WMIWindowsDefenderCompouterStatusClass = @"MSFT_MpComputerStatus";
        private const string WMIWindowsDefenderThreadClass = @"MSFT_MpThreat";
        private const string WMIWindowsDefenderNameSpace = @"Microsoft\Windows\Defender";
		private const string WindowsDefenderProductName = "Windows Defender";
		private const string WindowsDefenderVendorName = "Microsoft Corporation";

        /// <summary>
        /// Reads the Windows Defender status into the given product.
        /// </summary>
        /// <param name="windowsDefender">The product to fill.</param>
        /// <param name="securityCenterResult">The security center result.</param>
        /// <param name="securityCenterWMISearch">The WMI search.</param>
        public void GetWindowsDefenderStatus(Product windowsDefender, Data securityCenterResult, IWMISecurityCenterSearch securityCenterWMISearch) 
        {
            var queryResultProps =
                securityCenterWMISearch.QueryWMI(
                    WMIWindowsDefenderNameSpace, WMIWindowsDefenderCompouterStatusClass, securityCenterResult);
            // A failed query (null) or one with no instances leaves the product untouched and
            // skips the threat query.
            if (queryResultProps == null || queryResultProps.Count == 0)
            {
                return;
            }

            this.SetUpProduct(windowsDefender);
            this.MapPropertiesToComputerScanStatus(windowsDefender, securityCenterResult, queryResultProps);
            // The threat query runs only after a successful status query, and its result replaces
            // queryResultProps.
            queryResultProps =
                securityCenterWMISearch.QueryWMI(WMIWindowsDefenderNameSpace, WMIWindowsDefenderThreadClass, securityCenterResult);
            this.MapPropertiesToThreats(windowsDefender, securityCenterResult, queryResultProps);
        }

        private void MapPropertiesToComputerScanStatus(Product windowsDefender, Data securityCenterResult, IList<NameValueCollection> productPropertyCollections)
        {
            this.CheckProductAndData(windowsDefender, securityCenterResult);
            // Only the first instance is read; any further instances are ignored.
            var properties = productPropertyCollections[0];
            bool antiVirusEnabled = false;
            bool rtpEnabled = false;

			// QueryWMI stores each value through ToString, so booleans arrive as "True" or
			// "False"; a missing or unparseable value leaves the flag false.
			bool.TryParse(properties.Get(MpComputerStatus.AntivirusEnabled.ToString()), out antiVirusEnabled);
			bool.TryParse(properties.Get(MpComputerStatus.RealTimeProtectionEnabled.ToString()), out rtpEnabled);

            if (windowsDefender.Antivirus == null)
            {
                windowsDefender.Antivirus = new Antivirus();
            }

            windowsDefender.Antivirus.EngineVersion = properties.Get(MpComputerStatus.AMEngineVersion.ToString());
            windowsDefender.Antivirus.LastFullSystemScanTime = properties.Get(MpComputerStatus.FullScanEndTime.ToString());
            windowsDefender.Version = properties.Get(MpComputerStatus.AMProductVersion.ToString());
            windowsDefender.Antivirus.DataFileVersion = properties.Get(MpComputerStatus.AntivirusSignatureVersion.ToString());
            windowsDefender.Antivirus.SignaturesCount = properties.Get(MpComputerStatus.AntivirusSignatureAge.ToString());
            windowsDefender.Antivirus.Enabled = antiVirusEnabled;
            // Real-time protection is stored as 1 or 0 rather than as a bool.
            windowsDefender.Antivirus.CheckRTP = rtpEnabled ? 1 : 0;

            bool antispywareEnabled = false;
            bool.TryParse(properties.Get(MpComputerStatus.AntispywareEnabled.ToString()), out antispywareEnabled);
            if (windowsDefender.Antispyware == null)
            {
                windowsDefender.Antispyware = new Antispyware();
            }

            windowsDefender.Antispyware.DataFileVersion = properties.Get(MpComputerStatus.AntispywareSignatureVersion.ToString());
            // The engine version and last full scan time are the same properties already copied to
            // the Antivirus part.
            windowsDefender.Antispyware.EngineVersion = properties.Get(MpComputerStatus.AMEngineVersion.ToString());
            windowsDefender.Antispyware.LastFullSystemScanTime = properties.Get(MpComputerStatus.FullScanEndTime.ToString());
            windowsDefender.Antispyware.DataFileVersion = properties.Get(MpComputerStatus.AntispywareSignatureVersion.ToString());
            windowsDefender.Antispyware.SignaturesCount = properties.Get(MpComputerStatus.AntispywareSignatureAge.ToString());
            windowsDefender.Antispyware.Enabled = antispywareEnabled;
            // This flag mirrors the same real-time protection value as CheckRTP.
            windowsDefender.Antispyware.IsAntispyFileSystemProtectionStatusEnforced = rtpEnabled ? 1 : 0;
        }

        private void MapPropertiesToThreats(Product windowsDefender, Data securityCenterResult, IList<NameValueCollection> productPropertyCollections)
        {
            this.CheckProductAndData(windowsDefender, securityCenterResult);
            if (productPropertyCollections == null)
            {
                return;
            }

            // Antivirus is created by MapPropertiesToComputerScanStatus, so it is null here only
            // if that step has not run.
            if (windowsDefender.Antivirus == null)
            {
                return;
            }

            // Any earlier threat list is replaced, not merged.
            windowsDefender.Antivirus.ThreadLog = new ThreadLog();
            windowsDefender.Antivirus.ThreadLog.Threat = new List<Threat>();
            foreach (var properties in productPropertyCollections)
            {
                var threat = new Threat();
                // TypeID must be present and an integer; otherwise int.Parse throws, and nothing
                // here catches it.
                threat.ThreadType = int.Parse(properties.Get(MpThreat.TypeID.ToString()));
                windowsDefender.Antivirus.ThreadLog.Threat.Add(threat);
            }
        }

        /// <summary>
        /// Sets the Windows Defender product and vendor names when they are missing
        /// </summary>
        /// <param name="prod">The product to set up</param>
        private void SetUpProduct(Product prod)
        {
            if (prod == null)
            {
                prod = new Product();
            }

			// Names and vendor names are set only when null, so a product that already has names
			// keeps them.
			if (prod.Names == null)
            {
                prod.Names = new List<string>();
                prod.Names.Add(WindowsDefenderProductName);
            }

            if (prod.VendorNames == null)
            {
                prod.VendorNames = new List<string>();
                prod.VendorNames.Add(WindowsDefenderVendorName);
            }
        }

        private void CheckProductAndData(Product windowsDefender, Data securityCenterResult)
        {
            // A null product gets through SetUpProduct but is rejected here, before any property
            // is read.
            if (windowsDefender == null)
            {
                throw new ArgumentNullException("windowsDefender should not be null");
            }

            if (securityCenterResult == null)
            {
                throw new ArgumentNullException("securityCenterResult should not be null");
            }
        }
    }
}
