/*
 * Gathers operating-system inventory and holds it in two separate ways. CollectInfo runs a WMI
 * query for Win32_OperatingSystem, using _OMS as the management scope. It adds antivirus,
 * firewall, cached-logon and Remote Desktop status taken from ProductProvider and
 * RegistryProvider, and returns all of it as a new XmlDocument without setting any field.
 * SetSingleInfo is the other path: callers pass it one key/value pair at a time, it stores the
 * value in the matching private string field, and the read-only properties expose that field.
 * Every field starts as an empty string, so a property reads "" until its key has been supplied.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Management;
using System.Xml;
using FenviRen.Providers;

namespace InventoryDllTest
{
    /// <summary>
    /// Overrides SetSingleInfo and CollectInfo from InventoryInfo_Base. The two overrides share no
    /// state: the fields below are written only by SetSingleInfo and read only by the properties.
    /// </summary>
    public class InventoryInfo_OS : InventoryInfo_Base
    {
        #region fields

        /// <summary>
        /// Comma-separated list built up across SetSingleInfo calls. Unlike every other field it is
        /// appended to rather than overwritten, so repeated ANTIVIRUSES keys accumulate.
        /// </summary>
        private string _antiViruses = "";

        /// <summary>
        /// Each _str field holds the last raw string SetSingleInfo received for its key or alias,
        /// with no parsing or validation, and keeps its "" default if that key never arrives.
        /// </summary>
        private string _strBootDev = "";
        private string _strBuildNum = "";
        private string _strBuildType = "";
        private string _strCachedPasswordsStatus = "";
        private string _strCap = "";
        private string _strCodeSet = "";
        private string _strCountryCode = "";
        private string _strDateTime = "";

        private string _strDistributed = "";

        private string _strFirewallStatus = "";
        private string _strForAppBoost = "";
        private string _strFreePMem = "";
        private string _strFreeVMem = "";
        private string _strLastBoot = "";
        private string _strLocale = "";
        private string _strMan = "";
        private string _strMaxProcs = "";
        private string _strName = "";
        /// <summary>
        /// Filled by both the NUMBEROFLICENSEDUSERS enum key and the literal "NUMBEROFUSERS" alias
        /// in SetSingleInfo.
        /// </summary>
        private string _strNumLicUser = "";
        private string _strNumProc = "";
        private string _strNumUsers = "";
        private string _strOrg = "";
        private string _strOSLang = "";
        private string _strOSSuite = "";
        private string _strOSType = "";
        private string _strRegUser = "";
        private string _strRemoteDesktopStatus = "";
        private string _strSerialNum = "";
        private string _strSPMajor = "";
        private string _strSPMinor = "";
        private string _strStatus = "";
        private string _strSysDevice = "";
        private string _strSysDir = "";
        private string _strTimeZone = "";
        private string _strVersion = "";
        private string _strWinDir = "";

        /// <summary>
        /// Set only by the PLATFORMOS key; CollectInfo writes no element for it.
        /// </summary>
        private string _platformOS = "";

        #endregion

        #region constructors

        public InventoryInfo_OS()
        {
        }

        ~InventoryInfo_OS()
        {
        }

        #endregion

        #region properties

        public string BootDevice
        {
            get { return _strBootDev; }
        }

        public string BuildNumber
        {
            get { return _strBuildNum; }
        }

        public string BuildType
        {
            get { return _strBuildType; }
        }

        public string Caption
        {
            get { return _strCap; }
        }

        public string CodeSet
        {
            get { return _strCodeSet; }
        }

        public string CountryCode
        {
            get { return _strCountryCode; }
        }

        public string CurrentTimeZone
        {
            get { return _strTimeZone; }
        }

        public string Distributed
        {
            get { return _strDistributed; }
        }

        public string ForegroundApplicationBoost
        {
            get { return _strForAppBoost; }
        }

        public string FreePhysicalMemory
        {
            get { return _strFreePMem; }
        }

        public string FreeVirtualMemory
        {
            get { return _strFreeVMem; }
        }

        public string LastBootTime
        {
            get { return _strLastBoot; }
        }

        /// <summary>
        /// Inside this class an unqualified DateTime refers to this property, so any use of the
        /// System.DateTime type here has to be written fully qualified.
        /// </summary>
        public string DateTime
        {
            get { return _strDateTime; }
        }

        public string Locale
        {
            get { return _strLocale; }
        }

        public string Manufacturer
        {
            get { return _strMan; }
        }

        public string MaximumNumberOfProcesses
        {
            get { return _strMaxProcs; }
        }

        public string Name
        {
            get { return _strName; }
        }

        public string NumberOfLicensedUsers
        {
            get { return _strNumLicUser; }
        }

        public string NumberOfProcesses
        {
            get { return _strNumProc; }
        }

        /// <summary>
        /// Reads _strNumUsers, but the literal key "NUMBEROFUSERS" is also routed to _strNumLicUser
        /// by SetSingleInfo.
        /// </summary>
        public string NumberOfUsers
        {
            get { return _strNumUsers; }
        }

        public string Organisation
        {
            get { return _strOrg; }
        }

        public string OSLanguage
        {
            get { return _strOSLang; }
        }

        public string OSType
        {
            get { return _strOSType; }
        }

        public string RegisteredUser
        {
            get { return _strRegUser; }
        }

        public string SerialNumber
        {
            get { return _strSerialNum; }
        }

        public string ServicePackMajorVersion
        {
            get { return _strSPMajor; }
        }

        public string ServicePackMinorVersion
        {
            get { return _strSPMinor; }
        }

        public string Status
        {
            get { return _strStatus; }
        }

        public string SystemDevice
        {
            get { return _strSysDevice; }
        }

        public string SystemDirectory
        {
            get { return _strSysDir; }
        }

        public string Version
        {
            get { return _strVersion; }
        }

        public string WindowsDirectory
        {
            get { return _strWinDir; }
        }

        public string OSSuite
        {
            get { return _strOSSuite; }
        }

        public string PlatformOS
        {
            get { return _platformOS; }
        }

        /// <summary>
        /// Returns every ANTIVIRUSES value received so far, joined with commas, for example "A,B"
        /// after two calls.
        /// </summary>
        public string AntiViruses
        {
            get { return _antiViruses; }
        }

        public string FirewallStatus
        {
            get { return _strFirewallStatus; }
        }

        public string CachedPasswordsStatus
        {
            get { return _strCachedPasswordsStatus; }
        }

        public string RemoteDesktopStatus
        {
            get { return _strRemoteDesktopStatus; }
        }

        #endregion

        #region functions

        /// <summary>
        /// Stores one inventory value by key. The key is upper-cased and tested against every enum
        /// name and alias in turn. Each test is a separate if rather than else-if, so a key
        /// matching several tests sets each of those fields and an unmatched key changes nothing. A
        /// null key throws on ToUpper; a null val is stored as given.
        /// </summary>
        public override void SetSingleInfo(string s, string val)
        {
            // Upper-casing lets mixed-case keys match, such as the element names CollectInfo
            // writes. For example, "LastBootUpTime" becomes "LASTBOOTUPTIME" and hits the alias on
            // the LASTBOOT test.
            s = s.ToUpper();

            if (s == EInventoryItem_OS.BOOTDEVICE.ToString()) _strBootDev = val;
            if (s == EInventoryItem_OS.BUILDNUMBER.ToString()) _strBuildNum = val;
            if (s == EInventoryItem_OS.BUILDTYPE.ToString()) _strBuildType = val;
            if (s == EInventoryItem_OS.CAPTION.ToString()) _strCap = val;
            if (s == EInventoryItem_OS.CODESET.ToString()) _strCodeSet = val;
            if (s == EInventoryItem_OS.COUNTRYCODE.ToString()) _strCountryCode = val;
            // The literal aliases here and below are the upper-cased forms of the element names
            // CollectInfo emits ("LocalDateTime", "ForegroundApplicationBoost" and so on), so
            // values read back from that XML reach the same fields as the enum keys.
            if (s == EInventoryItem_OS.DATETIME.ToString() || s == "LOCALDATETIME")
                _strDateTime = val;
            if (s == EInventoryItem_OS.DISTRIBUTED.ToString()) _strDistributed = val;
            if (s == EInventoryItem_OS.FOREGROUNDAPPBOOST.ToString() ||
                s == "FOREGROUNDAPPLICATIONBOOST")
                _strForAppBoost = val;
            if (s == EInventoryItem_OS.FREEPHYSICALMEMORY.ToString()) _strFreePMem = val;
            if (s == EInventoryItem_OS.FREEVIRTUALMEMORY.ToString()) _strFreeVMem = val;
            if (s == EInventoryItem_OS.LASTBOOT.ToString() || s == "LASTBOOTUPTIME")
                _strLastBoot = val;
            if (s == EInventoryItem_OS.LOCALE.ToString()) _strLocale = val;
            if (s == EInventoryItem_OS.MANUFACTURER.ToString()) _strMan = val;
            if (s == EInventoryItem_OS.MAXPROCESSES.ToString() || s == "MAXNUMBEROFPROCESSES")
                _strMaxProcs = val;
            if (s == EInventoryItem_OS.NAME.ToString()) _strName = val;
            if (s == EInventoryItem_OS.NUMBEROFLICENSEDUSERS.ToString() || s == "NUMBEROFUSERS")
                _strNumLicUser = val;
            if (s == EInventoryItem_OS.NUMBEROFPROCESSES.ToString()) _strNumProc = val;
            if (s == EInventoryItem_OS.NUMBEROFUSERS.ToString()) _strNumUsers = val;
            if (s == EInventoryItem_OS.ORGANIZATION.ToString()) _strOrg = val;
            if (s == EInventoryItem_OS.OSLANGUAGE.ToString()) _strOSLang = val;
            if (s == EInventoryItem_OS.OSSUITE.ToString()) _strOSSuite = val;
            if (s == EInventoryItem_OS.OSTYPE.ToString()) _strOSType = val;
            if (s == EInventoryItem_OS.REGUSER.ToString() || s == "REGISTEREDUSER")
                _strRegUser = val;
            if (s == EInventoryItem_OS.SERIALNUMBER.ToString()) _strSerialNum = val;
            if (s == EInventoryItem_OS.SERVICEPACKMAJOR.ToString() ||
                s == "SERVICEPACKMAJORVERSION")
                _strSPMajor = val;
            if (s == EInventoryItem_OS.SERVICEPACKMINOR.ToString() ||
                s == "SERVICEPACKMINORVERSION")
                _strSPMinor = val;
            if (s == EInventoryItem_OS.STATUS.ToString()) _strStatus = val;
            if (s == EInventoryItem_OS.SYSTEMDEVICE.ToString()) _strSysDevice = val;
            if (s == EInventoryItem_OS.SYSTEMDIRECTORY.ToString()) _strSysDir = val;
            if (s == EInventoryItem_OS.TIMEZONE.ToString() || s == "CURRENTTIMEZONE")
                _strTimeZone = val;
            if (s == EInventoryItem_OS.VERSION.ToString()) _strVersion = val;
            if (s == EInventoryItem_OS.WINDOWSDIRECTORY.ToString()) _strWinDir = val;
            if (s == EInventoryItem_OS.PLATFORMOS.ToString()) _platformOS = val;

            // Appends instead of assigning, adding a comma only when something is already stored.
            // Tracing "A" then "B" gives "A" and then "A,B". An empty first value leaves the field
            // "" and so suppresses the separator before the next one.
            if (s == EInventoryItem_OS.ANTIVIRUSES.ToString()) {
                if (_antiViruses != string.Empty) _antiViruses += ",";
                _antiViruses += val;
            }
            if (s == EInventoryItem_OS.FIREWALLSTATUS.ToString() ) _strFirewallStatus = val;
            if (s == EInventoryItem_OS.CACHEDPASSWORDSSTATUS.ToString()) _strCachedPasswordsStatus = val;
            if (s == EInventoryItem_OS.REMOTEDESKTOPSTATUS.ToString()) _strRemoteDesktopStatus = val;
        }

        /// <summary>
        /// Builds the OS inventory XML. It returns null when the query yields no instances. With
        /// one instance, that instance's ITEM element is the document root. With several, each
        /// becomes an ELEMENT under a shared ITEM root. Each element then receives the WMI property
        /// children followed by the antivirus, cached-password, firewall and Remote Desktop nodes.
        /// </summary>
        public override XmlDocument CollectInfo()
        {
            // Product and registry status is fetched once, before the WMI query, and the same
            // results are appended to every OS element. ToList fixes each sequence so the later
            // enumerations see the same products.
            var antiVirusProducts = new ProductProvider().RetrieveProductStatus("AntivirusProduct").ToList();
            var firewallProducts = new ProductProvider().RetrieveProductStatus("FirewallProduct").ToList();
            var cachedPasswordsStatus = GetCachedPasswordsStatus();
            var remoteDesktopStatus = GetRemoteDesktopStatus();

            // All properties are selected because the loop below reads over thirty of them by
            // name.
            var query = new ObjectQuery("select * from Win32_OperatingSystem");
            var searcher = new ManagementObjectSearcher(_OMS, query);

            XmlDocument xmlDoc = null;
            XmlElement root = null;
            ManagementObjectCollection osCollection = searcher.Get();
            // With zero instances xmlDoc stays null and that null is what the method returns.
            if (osCollection.Count > 0)
            {
                xmlDoc = new XmlDocument();
                // A document may have only one root element, so multiple instances need a wrapper.
                // The wrapper's name attribute is the bare OS value, while the children carry
                // numbered names.
                if (osCollection.Count > 1)
                {
                    root = xmlDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    xmlDoc.AppendChild(root);
                    XMLHelper.XmlSetAttribute(xmlDoc, root, "name",
                                              EInventoryItem_WMIClass.OS.ToString());
                }

                // i numbers the instances from 1. It is used only when the wrapper exists, and is
                // incremented at the end of every pass.
                int i = 1;
                string attributeName = "";
                foreach (ManagementObject os in osCollection)
                {
                    XmlElement item = null;
                    if (root != null)
                    {
                        item = xmlDoc.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
                        // Gives names such as "OS 1" and "OS 2" when wrapped. In the
                        // single-instance path attributeName stays "", so the name is the OS value
                        // alone.
                        attributeName = " " + i;
                    }
                    else
                        item = xmlDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    XMLHelper.XmlSetAttribute(xmlDoc, item, "name",
                                              EInventoryItem_WMIClass.OS.ToString() +
                                              attributeName);
                    if (root != null)
                        root.AppendChild(item);
                    else
                        xmlDoc.AppendChild(item);

                    //see http://msdn.microsoft.com/library/default.asp?url=/library/en-us/wmisdk/wmi/win32_operatingsystem.asp

                    //begin - process os properties
                    try
                    {
                        // Each property sits in its own try so a NullReferenceException on one is
                        // swallowed and the rest are still written. Any other exception, such as a
                        // failed cast or a property the instance lacks, leaves CollectInfo. A null
                        // property value writes no element at all.
                        if (os["BootDevice"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                xmlDoc, item, "BootDevice", os["BootDevice"].ToString(), "name",
                                "Name of the disk drive from which this OS boots");
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["BuildNumber"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, item, "BuildNumber",
                                                                          os["BuildNumber"].ToString(),
                                                                          "name", "Build number");
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["BuildType"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                xmlDoc, item, "BuildType", os["BuildType"].ToString(), "name",
                                "Type of build used for this operating system");
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        // The Caption property is written under an element named "Name", and the
                        // Name property further down under "Caption". Readers of this XML must use
                        // those element names.
                        if (os["Caption"] != null)
                            XMLHelper.XmlCreateChildTextNode(xmlDoc, item, "Name",
                                                             os["Caption"].ToString());
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["CodeSet"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, item, "CodeSet",
                                                                          os["CodeSet"].ToString(),
                                                                          "name",
                                                                          "Code page value in use");
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["CountryCode"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                xmlDoc, item, "CountryCode", os["CountryCode"].ToString(), "name",
                                "Code for the country/region in use");
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        // Written as the raw WMI number; only the attribute text says it is a
                        // minute offset, and no conversion is applied.
                        if (os["CurrentTimeZone"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                xmlDoc, item, "CurrentTimeZone", os["CurrentTimeZone"].ToString(),
                                "name", "Number of minutes the operating system is offset from GMT");
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["Distributed"] != null)
                            XMLHelper.XmlCreateChildTextNode(
                                xmlDoc, item, "Distributed", os["Distributed"].ToString());
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["ForegroundApplicationBoost"] != null)
                        {
                            // The unboxing cast requires the stored value to be exactly a byte.
                            // The translator then turns that code into the text written out.
                            byte tempByte = (byte) os["ForegroundApplicationBoost"];
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                xmlDoc, item, "ForegroundApplicationBoost",
                                WMICodeTranslator.TranslateApplicationBoost(tempByte), "name",
                                "Increase in priority given to the foreground application");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["FreePhysicalMemory"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                xmlDoc, item, "FreePhysicalMemory",
                                os["FreePhysicalMemory"].ToString(), "name",
                                "Physical memory available, kilobytes");
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["FreeVirtualMemory"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                xmlDoc, item, "FreeVirtualMemory", os["FreeVirtualMemory"].ToString(),
                                "name", "Virtual memory available, kilobytes");
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        // The raw WMI datetime string is passed through
                        // WMICodeTranslator.TranslateDate before being stored; LocalDateTime below
                        // is handled the same way.
                        if (os["LastBootUpTime"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                xmlDoc, item, "LastBootUpTime",
                                WMICodeTranslator.TranslateDate(os["LastBootUpTime"].ToString()),
                                "name", "Date/time when the operating system was last booted");
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["LocalDateTime"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                xmlDoc, item, "LocalDateTime",
                                WMICodeTranslator.TranslateDate(os["LocalDateTime"].ToString()),
                                "name",
                                "Operating system's version of the local date and time of day (valid in the moment of query)");
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["Locale"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, item, "Locale",
                                                                          os["Locale"].ToString(),
                                                                          "name",
                                                                          "Language identifier in use");
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["Manufacturer"] != null)
                            XMLHelper.XmlCreateChildTextNode(xmlDoc, item, "Manufacturer",
                                                             os["Manufacturer"].ToString());
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["MaxNumberOfProcesses"] != null)
                        {
                            // Unboxed as uint, so the stored value must be exactly that type.
                            uint tempUInt32 = (uint) os["MaxNumberOfProcesses"];
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                xmlDoc, item, "MaxNumberOfProcesses", tempUInt32.ToString(), "name",
                                "Maximum number of processes the operating system can support");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        // See the Caption note above: this WMI Name value lands in a "Caption"
                        // element.
                        if (os["Name"] != null)
                            XMLHelper.XmlCreateChildTextNode(xmlDoc, item, "Caption",
                                                             os["Name"].ToString());
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["NumberOfLicensedUsers"] != null)
                        {
                            // Zero is reported as "Unlimited", since !(x > 0) is true only for 0
                            // on an unsigned value. For example, 0 becomes "Unlimited" and 25
                            // becomes "25".
                            uint tempUInt32 = (uint) os["NumberOfLicensedUsers"];
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                xmlDoc, item, "NumberOfLicensedUsers",
                                !(tempUInt32 > 0) ? "Unlimited" : tempUInt32.ToString(), "name",
                                "Number of user licenses");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["NumberOfProcesses"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                xmlDoc, item, "NumberOfProcesses",
                                os["NumberOfProcesses"].ToString(), "name",
                                "Number of processes currently running");
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["NumberOfUsers"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                xmlDoc, item, "NumberOfUsers", os["NumberOfUsers"].ToString(),
                                "name", "Current number of user sessions");
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["Organization"] != null)
                            XMLHelper.XmlCreateChildTextNode(xmlDoc, item, "Organization",
                                                             os["Organization"].ToString());
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["OSLanguage"] != null)
                        {
                            // The numeric language code is written only in the form returned by
                            // TranslateOSLanguage, not as the raw number.
                            uint tempUInt32 = (uint) os["OSLanguage"];
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                xmlDoc, item, "OSLanguage", WMICodeTranslator.TranslateOSLanguage(
                                                                tempUInt32), "name", "Language version");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["OSType"] != null)
                        {
                            // Unboxed as ushort before translation; a value of any other boxed
                            // type would throw an InvalidCastException, which the catch does not
                            // handle.
                            var tempUInt16 = (ushort) os["OSType"];
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                xmlDoc, item, "OSType",
                                WMICodeTranslator.TranslateOSType(tempUInt16), "name",
                                "Type of operating system");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["RegisteredUser"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                xmlDoc, item, "RegisteredUser", os["RegisteredUser"].ToString(),
                                "name", "Name of the registered user");
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["SerialNumber"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                xmlDoc, item, "SerialNumber", os["SerialNumber"].ToString(),
                                "name", "Serial identification number");
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["ServicePackMajorVersion"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                xmlDoc, item, "ServicePackMajorVersion",
                                os["ServicePackMajorVersion"].ToString(), "name",
                                "Service pack installed, major version number");
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["ServicePackMinorVersion"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                xmlDoc, item, "ServicePackMinorVersion",
                                os["ServicePackMinorVersion"].ToString(), "name",
                                "Service pack installed, minor version number");
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["Status"] != null)
                            XMLHelper.XmlCreateChildTextNode(xmlDoc, item, "Status",
                                                             os["Status"].ToString());
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["SystemDevice"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                xmlDoc, item, "SystemDevice", os["SystemDevice"].ToString(), "name",
                                "Physical disk partition on which the OS is installed");
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["SystemDirectory"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                xmlDoc, item, "SystemDirectory", os["SystemDirectory"].ToString(),
                                "name", "System directory");
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["Version"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                xmlDoc, item, "Version", os["Version"].ToString(), "name",
                                "Version number");
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (os["WindowsDirectory"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                xmlDoc, item, "WindowsDirectory", os["WindowsDirectory"].ToString(),
                                "name", "Windows directory");
                    }
                    catch (NullReferenceException)
                    {
                    }
                    // send OSProductSuite flags
                    try {
                        // OSProductSuite is a bit mask. Each of the low eight bits that is set
                        // produces one child element, and higher bits are ignored.
                        if ( os["OSProductSuite"] != null )
                        {
                            // The parent node is created whenever the property is non-null, so a
                            // mask of 0 still yields an empty OSProductSuite element.
                            var osProductSuiteNode = XMLHelper.XmlCreateChildNodeWithAttribute(xmlDoc, item, "OSProductSuite",
                                "name", "Installed and licensed system product additions");

                            // For example, 18 is 16 + 2, which writes Suite2 (Enterprise) and
                            // Suite5 (Terminal Server) and nothing else.
                            var tempUInt32 = (uint) os["OSProductSuite"];

                            // send small business flag
                            if ((tempUInt32 & 1u) > 0)
                                XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                    xmlDoc, osProductSuiteNode, "Suite1", "installed", "name", "Small Business");

                            // send enterprise flag
                            if ((tempUInt32 & 2u) > 0)
                                XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                    xmlDoc, osProductSuiteNode, "Suite2", "installed", "name", "Enterprise");

                            // send backoffice flag
                            if ((tempUInt32 & 4u) > 0)
                                XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                    xmlDoc, osProductSuiteNode, "Suite3", "installed", "name", "BackOffice");

                            // send communications flag
                            if ((tempUInt32 & 8u) > 0)
                                XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                    xmlDoc, osProductSuiteNode, "Suite4", "installed", "name", "Communication Server");

                            // send terminal flag
                            if ((tempUInt32 & 16u) > 0)
                                XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                    xmlDoc, osProductSuiteNode, "Suite5", "installed", "name", "Terminal Server");

                            // send small business restricted flag
                            if ((tempUInt32 & 32u) > 0)
                                XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                    xmlDoc, osProductSuiteNode, "Suite6", "installed", "name", "Small Business (Restricted)");

                            // send embedded nt flag
                            if ((tempUInt32 & 64u) > 0)
                                XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                    xmlDoc, osProductSuiteNode, "Suite7", "installed", "name", "Embedded NT");

                            // send datacenter flag
                            if ((tempUInt32 & 128u) > 0)
                                XMLHelper.XmlCreateChildTextNodeWithAttribute(
                                    xmlDoc, osProductSuiteNode, "Suite8", "installed", "name", "Data Centre");
                        }
                    } catch ( NullReferenceException )
                    {
                    }
                    
                    //end - process os properties

                    AddAntiVirusesToXML(xmlDoc, item, antiVirusProducts);
                    // These four nodes follow the WMI properties in a fixed order: AntiViruses,
                    // CachedPasswordsStatus, FirewallStatus, RemoteDesktopStatus. Unlike the other
                    // three, the firewall step reads the Windows firewall registry values again on
                    // every pass.
                    AddCachedPasswordsStatusToXml(xmlDoc, item, cachedPasswordsStatus);
                    AddFirewallStatusToXML(xmlDoc, item, firewallProducts);
                    AddRemoteDesktopStatusToXml(xmlDoc, item, remoteDesktopStatus);

                    // Advanced for every instance, including the single-instance case where the
                    // number is never used.
                    i++;
                }
            }

            // Null when the query found no instances, otherwise the document built above.
            return xmlDoc;
        }

        /// <summary>
        /// Maps the Winlogon CachedLogonsCount registry string to a status word. A lookup that
        /// fails or text that is not an integer gives "UNKNOWN". For example, "0" gives "Disabled",
        /// "10" gives "Enabled", and "-1" gives "UNKNOWN".
        /// </summary>
        private static string GetCachedPasswordsStatus()
        {
            string cachedLogonsCountString;
            int cachedLogonsCount;

            // The && short-circuits, so TryParse runs only when the registry lookup returns true.
            // string.Empty is the default handed to the lookup, and it would not parse as an
            // integer.
            if (RegistryProvider.RetrieveRegistryValue(@"Software\Microsoft\Windows NT\CurrentVersion\Winlogon", "CachedLogonsCount", out cachedLogonsCountString, string.Empty) &&
                int.TryParse(cachedLogonsCountString, out cachedLogonsCount))
            {
                if (cachedLogonsCount == 0)
                {
                    return "Disabled";
                }
                // Only negative counts reach the "UNKNOWN" branch here, since zero has already
                // returned.
                return cachedLogonsCount > 0
                    ? "Enabled"
                    : "UNKNOWN";
            }
            return "UNKNOWN";
        }

        /// <summary>
        /// Maps fDenyTSConnections, a deny flag, to a status word, so the value reads inverted: 1
        /// gives "Disabled", 0 gives "Enabled", and anything else, or a failed lookup, gives
        /// "UNKNOWN".
        /// </summary>
        private static string GetRemoteDesktopStatus()
        {
            int value;
            // -1 is the default handed to the lookup; if it ends up in value it falls through to
            // "UNKNOWN".
            if (RegistryProvider.RetrieveRegistryValue(@"SYSTEM\CurrentControlSet\Control\Terminal Server", "fDenyTSConnections", out value, -1))
            {
                if (value == 1)
                {
                    return "Disabled";
                }
                return value == 0
                    ? "Enabled"
                    : "UNKNOWN";
            }
            return "UNKNOWN";
        }

        /// <summary>
        /// Writes an AntiViruses node under root with one numbered child per product. The node is
        /// created even when the list is empty, so consumers always find it.
        /// </summary>
        private static void AddAntiVirusesToXML(XmlDocument xmlDoc, XmlElement root, IEnumerable<Product> antiVirusProducts)
        {
            var antiVirusesNode = xmlDoc.CreateElement("AntiViruses");
            root.AppendChild(antiVirusesNode);

            int count = 1;
            foreach (var product in antiVirusProducts)
            {
                // Children are named AntiVirus_1, AntiVirus_2 and so on, in enumeration order.
                // Each holds Name, Status and UpToDate text nodes.
                var currentVirusNode = xmlDoc.CreateElement(string.Format("AntiVirus_{0}", count));
                antiVirusesNode.AppendChild(currentVirusNode);

                XMLHelper.XmlCreateChildTextNode(xmlDoc, currentVirusNode, "Name",
                    product.Name);
                // Status is reduced to "Enabled" or "Disabled" by ProductStatusToString.
                XMLHelper.XmlCreateChildTextNode(xmlDoc, currentVirusNode, "Status", ProductStatusToString(product.Status));
                XMLHelper.XmlCreateChildTextNode(xmlDoc, currentVirusNode, "UpToDate", product.UpToDate);

                count++;
            }
        }

        /// <summary>
        /// Adds the string from GetCachedPasswordsStatus unchanged as a CachedPasswordsStatus text
        /// node.
        /// </summary>
        private static void AddCachedPasswordsStatusToXml(XmlDocument xmlDoc, XmlElement root, string cachedPasswordsStatus)
        {
            XMLHelper.XmlCreateChildTextNode(xmlDoc, root,
                "CachedPasswordsStatus", cachedPasswordsStatus);
        }

        /// <summary>
        /// Writes a single FirewallStatus node that reads "Enabled" if the built-in firewall or any
        /// reported firewall product is enabled, and "Disabled" otherwise.
        /// </summary>
        private static void AddFirewallStatusToXML(XmlDocument xmlDoc, XmlElement root, IEnumerable<Product> firewallProducts)
        {
            // The built-in Windows firewall is checked first, straight from the registry, on every
            // call.
            var firewallProductStatus = GetWindowsFirewallStatus();
            
            // GetWindowsFirewallStatus returns only Enabled or Disabled, so this branch runs
            // exactly when it reported Disabled; the product list is then consulted as a fallback.
            if (firewallProductStatus != ProductStatus.Enabled)
            {
                firewallProductStatus = GetThirdPartyFirewallStatus(firewallProducts);
            }

            XMLHelper.XmlCreateChildTextNode(xmlDoc, root, "FirewallStatus", ProductStatusToString(firewallProductStatus));
        }

        /// <summary>
        /// Converts the boolean registry check into a ProductStatus so it can share
        /// ProductStatusToString with third-party results.
        /// </summary>
        private static ProductStatus GetWindowsFirewallStatus()
        {
            if (!IsWindowsFirewallEnabled())
            {
                return ProductStatus.Disabled;
            }

            return ProductStatus.Enabled;
        }


        /// <summary>
        /// Checks the Standard, Domain and Public profile keys in that order and returns true at
        /// the first non-zero EnableFirewall value. Later profiles are read only when earlier ones
        /// are 0.
        /// </summary>
        private static bool IsWindowsFirewallEnabled()
        {
            const string RegistryKeyForWindowsFirewallStandardProfile =
                @"SYSTEM\CurrentControlSet\Services\SharedAccess\Parameters\FirewallPolicy\StandardProfile";
            const string RegistryKeyForWindowsFirewallDomainProfile =
                @"SYSTEM\CurrentControlSet\Services\SharedAccess\Parameters\FirewallPolicy\DomainProfile";
            const string RegistryKeyForWindowsFirewallPublicProfile =
                @"SYSTEM\CurrentControlSet\Services\SharedAccess\Parameters\FirewallPolicy\PublicProfile";

            // Any non-zero value counts as enabled, not only 1.
            if (GetFirewallEnabledState(RegistryKeyForWindowsFirewallStandardProfile) != 0)
            {
                return true;
            }

            if (GetFirewallEnabledState(RegistryKeyForWindowsFirewallDomainProfile) != 0)
            {
                return true;
            }

            if (GetFirewallEnabledState(RegistryKeyForWindowsFirewallPublicProfile) != 0)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Called with each of the three profile paths despite the parameter's name. It returns the
        /// EnableFirewall value from that key.
        /// </summary>
        private static int GetFirewallEnabledState(string registryKeyForWindowsFirewallStandardProfile)
        {
            // The cast to int unboxes, so it requires the stored value to be a boxed int (a
            // registry DWORD); other value kinds make the cast throw.
            return (int) RegistryProvider.GetRegistryKey(registryKeyForWindowsFirewallStandardProfile).GetValue("EnableFirewall");
        }

        /// <summary>
        /// Enabled if at least one product reports Enabled. An empty list gives Disabled, since Any
        /// is false on no elements.
        /// </summary>
        private static ProductStatus GetThirdPartyFirewallStatus(IEnumerable<Product> firewallProducts)
        {
            return firewallProducts.Any(p => p.Status == ProductStatus.Enabled)
                ? ProductStatus.Enabled
                : ProductStatus.Disabled;
        }

        /// <summary>
        /// Collapses every state other than Enabled, including unknown ones, to "Disabled"; the XML
        /// therefore only ever shows these two words.
        /// </summary>
        private static string ProductStatusToString(ProductStatus state)
        {
            return state != ProductStatus.Enabled ? "Disabled" : "Enabled";
        }

        /// <summary>
        /// Adds the string from GetRemoteDesktopStatus unchanged as a RemoteDesktopStatus text
        /// node.
        /// </summary>
        private static void AddRemoteDesktopStatusToXml(XmlDocument xmlDoc, XmlElement root, string remoteDesktopStatus)
        {
            XMLHelper.XmlCreateChildTextNode(xmlDoc, root,
                "RemoteDesktopStatus", remoteDesktopStatus);
        }

        #endregion
    }
}
