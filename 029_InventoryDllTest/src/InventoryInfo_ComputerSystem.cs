/*
 * Describes the computer from Win32_ComputerSystem data plus three lists gathered first: the
 * owners of explorer.exe processes, local administrators from a provider, and network status
 * strings from another provider. CollectInfo fetches those lists once and then builds an
 * XmlDocument in which one instance becomes the document element and several sit as numbered
 * children of an item root; the same three lists are appended to every instance element through
 * the Add helpers. Coded values such as domain role and power state pass through WMICodeTranslator
 * before they are written. SetSingleInfo fills the string fields behind the read-only properties
 * by name, overwriting scalar fields and comma-appending the three list fields; CollectInfo never
 * touches those fields.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Management;
using System.Xml;
using FenviRen.Providers;
using log4net;

namespace InventoryDllTest
{
    /// <summary>
    /// Three of this class's fields hold comma-joined lists that grow with each matching
    /// SetSingleInfo call instead of being replaced.
    /// </summary>
    public class InventoryInfo_ComputerSystem : InventoryInfo_Base
    {
        
        // Public properties

        // Bootup
        public string Bootup
        { // Bootup
            get
            {
                return _strBootup;
            }
        } // Bootup

        // ConnectedNetworkAdapters
        public string ConnectedNetworkAdapters
        { // ConnectedNetworkAdapters
            get
            {
                // Comma-joined text accumulated by SetSingleInfo, e.g. "A,B" after two
                // CONNECTEDNETWORKADAPTERS calls; the adapter list that CollectInfo writes into
                // the XML is not stored here.
                return _strConnectedNetworkAdapters;
            }
        } // ConnectedNetworkAdapters

        // Domain
        public string Domain
        { // Domain
            get
            {
                return _strDomain;
            }
        } // Domain

        // DomainRole
        public string DomainRole
        { // DomainRole
            get
            {
                return _strDomainRole;
            }
        } // DomainRole

        // InfraredSupport
        public string InfraredSupport
        { // InfraredSupport
            get
            {
                return _strIR;
            }
        } // InfraredSupport

        public string Manufacturer
        { // Manufacturer
            get
            {
                return _strMan;
            }
        } // Manufacturer

        // Model
        public string Model
        { // Model
            get
            {
                return _strModel;
            }
        } // Model

        // Name
        public string Name
        { // Name
            get
            {
                return _strName;
            }
        } // Name

        // NumberOfProcessors
        public string NumberOfProcessors
        { // NumberOfProcessors
            get
            {
                return _strNumProc;
            }
        } // NumberOfProcessors

        // PowerManagementSupport
        public string PowerManagementSupport
        { // PowerManagementSupport
            get
            {
                return _strPowerSupport;
            }
        } // PowerManagementSupport

        // PowerState
        public string PowerState
        { // PowerState
            get
            {
                return _strPowerState;
            }
        } // PowerState

        // PowerSupply
        public string PowerSupplyState
        { // PowerSupply
            get
            {
                return _strPowerSupply;
            }
        } // PowerSupply

        // Status
        public string Status
        { // Status
            get
            {
                return _strStatus;
            }
        } // Status

        // SysType
        public string SystemType
        { // SysType
            get
            {
                return _strSysType;
            }
        } // SysType

        // ThermalState
        public string ThermalState
        { // ThermalState
            get
            {
                return _strThermal;
            }
        } // ThermalState

        // TotalPhysicalMemory
        public string TotalPhysicalMemory
        { // TotalPhysicalMemory
            get
            {
                return _strMem;
            }
        } // TotalPhysicalMemory

        // UserName
        public string UserName
        { // UserName
            get
            {
                return _strUser;
            }
        } // UserName

        // Wakeup
        public string WakeupType
        { // Wakeup
            get
            {
                return _strWakeup;
            }
        } // Wakeup

        public string LoggedInUsers
        { // LoggedInUsers
            get
            {
                // Comma-joined list from repeated LOGGEDINUSERS calls to SetSingleInfo; it is
                // separate from the explorer.exe owner list that CollectInfo gathers.
                return _strLoggedInUsers;
            }
        } // LoggedInUsers

        public string AdminUsers
        { // AdminUsers
            get
            {
                // Comma-joined list built from ADMINUSERS calls, empty until the first one
                // arrives.
                return _strAdminUsers;
            }
        } // AdminUsers

        // Private variables
        // Bootup
        private string _strBootup = "";

        // Domain
        private string _strDomain = "";

        // DomainRole
        private string _strDomainRole = "";

        // InfraredSupport
        private string _strIR = "";

        // Manufacturer
        private string _strMan = "";

        // Model
        private string _strModel = "";

        // Name
        private string _strName = "";

        // NumProc
        private string _strNumProc = "";

        // PowerSupport
        private string _strPowerSupport = "";

        // PowerState
        private string _strPowerState = "";

        // PowerSupply
        private string _strPowerSupply = "";

        // Status
        private string _strStatus = "";

        // SysType
        private string _strSysType = "";

        // ThermalState
        private string _strThermal = "";

        // TotalPhysicalMemory
        private string _strMem = "";

        // UserName
        private string _strUser = "";

        // Wakeup
        private string _strWakeup = "";

        /// <summary>
        /// An empty value means no entry has been added yet; SetSingleInfo writes a comma only
        /// before the second and later entries.
        /// </summary>
        private string _strLoggedInUsers = "";

        private string _strAdminUsers = "";

        private string _strConnectedNetworkAdapters = "";

        /// <summary>
        /// Constructor
        /// </summary>
        public InventoryInfo_ComputerSystem()
        { // constructor
        } // constructor

        /// <summary>
        /// Destructor
        /// </summary>
        ~InventoryInfo_ComputerSystem()
        { // destructor
        } // destructor

        /// <summary>
        /// Set single propery
        /// </summary>
        /// <param name="s"> Property name (as string) </param>
        /// <param name="val"> Property value (as string) </param>
        public override void SetSingleInfo(string s, string val)
        { // SetSingleInfo
            // Upper-cased before comparing with the enum member names, which ToString returns as
            // declared, so matching ignores case; a null name throws here.
            s = s.ToUpper();
            // Independent if statements: every name is tested, an unknown name is ignored, and a
            // repeated name overwrites a scalar field.
            if (s == EInventoryItem_COMPUTERSYSTEM.BOOTUPSTATE.ToString())
                _strBootup = val;
            if (s == EInventoryItem_COMPUTERSYSTEM.DOMAIN.ToString())
                _strDomain = val;
            if (s == EInventoryItem_COMPUTERSYSTEM.DOMAINROLE.ToString())
                _strDomainRole = val;
            if (s == EInventoryItem_COMPUTERSYSTEM.IRSUPPORTED.ToString())
                _strIR = val;
            if (s == EInventoryItem_COMPUTERSYSTEM.MANUFACTURER.ToString())
                _strMan = val;
            if (s == EInventoryItem_COMPUTERSYSTEM.MODEL.ToString())
                _strModel = val;
            if (s == EInventoryItem_COMPUTERSYSTEM.NAME.ToString())
                _strName = val;
            if (s == EInventoryItem_COMPUTERSYSTEM.NUMBEROFPROCESSORS.ToString())
                _strNumProc = val;
            if (s == EInventoryItem_COMPUTERSYSTEM.POWERMGMNTSUPPORT.ToString())
                _strPowerSupport = val;
            if (s == EInventoryItem_COMPUTERSYSTEM.POWERSTATE.ToString())
                _strPowerState = val;
            if (s == EInventoryItem_COMPUTERSYSTEM.POWERSUPPLYSTATE.ToString())
                _strPowerSupply = val;
            if (s == EInventoryItem_COMPUTERSYSTEM.STATUS.ToString())
                _strStatus = val;
            if (s == EInventoryItem_COMPUTERSYSTEM.SYSTEMTYPE.ToString())
                _strSysType = val;
            if (s == EInventoryItem_COMPUTERSYSTEM.THERMALSTATE.ToString())
                _strThermal = val;
            // The enum member compared here is spelled TOTALPYSICALMEM, so that exact name, in any
            // case, is what sets _strMem.
            if (s == EInventoryItem_COMPUTERSYSTEM.TOTALPYSICALMEM.ToString())
                _strMem = val;
            if (s == EInventoryItem_COMPUTERSYSTEM.USERNAME.ToString())
                _strUser = val;
            if (s == EInventoryItem_COMPUTERSYSTEM.WAKEUPTYPE.ToString())
                _strWakeup = val;
            // The list fields append instead of overwrite: "a" then "b" gives "a,b", and
            // duplicates are kept; if the first value is empty the field stays empty, so the
            // following value is stored without a leading comma.
            if (s == EInventoryItem_COMPUTERSYSTEM.LOGGEDINUSERS.ToString())
            {
                if (_strLoggedInUsers != string.Empty)
                    _strLoggedInUsers += ",";
                _strLoggedInUsers += val;
            }
            if (s == EInventoryItem_COMPUTERSYSTEM.ADMINUSERS.ToString())
            {
                if (_strAdminUsers != string.Empty)
                    _strAdminUsers += ",";
                _strAdminUsers += val;
            }
            if (s == EInventoryItem_COMPUTERSYSTEM.CONNECTEDNETWORKADAPTERS.ToString())
            {
                if (_strConnectedNetworkAdapters != string.Empty)
                    _strConnectedNetworkAdapters += ",";
                _strConnectedNetworkAdapters += val;
            }
        } // SetSingleInfo

        /// <summary>
        /// Gather info
        /// </summary>
        public override XmlDocument CollectInfo()
        { // CollectInfo
            // The three lists are gathered once, before the WMI query, and the same lists are
            // attached to every instance element; ToList enumerates each provider result right
            // here, so any exception from these calls leaves CollectInfo before any XML exists.
            List<string> loggedInUsers = GetLoggedInUsers();
            var localAdmins = new LocalAdminProvider().RetrieveLocalAdmins().ToList();
            var networks = new NetworkProvider().RetrieveNetworkStatus().ToList();
            // All properties of every Win32_ComputerSystem instance within the _OMS scope
            // inherited from the base class.
            ObjectQuery oQ = new ObjectQuery("select * from Win32_ComputerSystem");
            ManagementObjectSearcher oS = new ManagementObjectSearcher(_OMS, oQ);
            XmlDocument doc = null;
            XmlElement rootElement = null;
            ManagementObjectCollection oC = oS.Get();

            // No instance means null is returned, not an empty document.
            if (oC.Count > 0)
            { // if there is at least one
                doc = new XmlDocument();

                // if more than one instance, add <item> as root, elements will be created as child nodes
                if (oC.Count > 1)
                { // more than one
                    // I must add an item tag for my xml doc
                    rootElement = doc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    // Set only for two or more instances; a single instance's item element becomes
                    // the document element instead, because an XmlDocument holds just one.
                    doc.AppendChild(rootElement);
                    // create attribute for the root element
                    XMLHelper.XmlSetAttribute(doc, rootElement, "name", EInventoryItem_WMIClass.COMPUTERSYSTEM.ToString());
                } // more than one

                // Number of found instance
                int nCount = 1;
                // Empty for one instance, giving the name "COMPUTERSYSTEM"; otherwise rebuilt on
                // each pass, e.g. " 2" yields "COMPUTERSYSTEM 2".
                string strPostfix = "";

                foreach (ManagementObject mO in oC)
                { // foreach instance found
                    XmlElement colItem = null;
                    // If there is more than one instance of a media, add a number postfix to the name of the instances
                    if (rootElement != null)
                    { // add element
                        colItem = doc.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
                        strPostfix = " " + nCount.ToString();
                    } // add element
                    else
                        colItem = doc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    XMLHelper.XmlSetAttribute(doc, colItem, "name", EInventoryItem_WMIClass.COMPUTERSYSTEM.ToString() + strPostfix);

                    // The instance element is attached before any field is written, so every child
                    // added below already sits in the document tree.
                    if (rootElement != null)
                        rootElement.AppendChild(colItem);
                    else
                        doc.AppendChild(colItem);

                    /*
                     * BootupState
                     */
                    try
                    { // BootupState
                        // Without braces the if guards only the single XMLHelper call; a null
                        // value writes no child, and the try lets later properties still be read
                        // if a NullReferenceException occurs.
                        if (mO["BootupState"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, colItem,
                                "BootupState",
                                mO["BootupState"].ToString(),
                                "name",
                                "Bootup state");
                    } // BootupState
                    catch (NullReferenceException) { }

                    /*
                     * Domain
                     */
                    try
                    { // Domain
                        if (mO["Domain"] != null)
                            XMLHelper.XmlCreateChildTextNode(doc, colItem,
                                "Domain",
                                mO["Domain"].ToString());
                    } // Domain
                    catch (NullReferenceException) { }

                    /*
                     * DomainRole
                     */
                    try
                    { // DomainRole
                        if (mO["DomainRole"] != null)
                        { // DomainRole
                            // This is an unboxing cast, so the value must be boxed as exactly
                            // ushort; the numeric code is written as the text WMICodeTranslator
                            // returns, with a readable label attribute.
                            ushort domrole = (ushort)mO["DomainRole"];
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, colItem,
                                "DomainRole",
                                WMICodeTranslator.TranslateDomainRole(domrole),
                                "name",
                                "Role of this computer in a domain");
                        } // DomainRole
                    } // DomainRole
                    catch (NullReferenceException) { }

                    /*
                     * InfraredSupported
                     */
                    try
                    { // InfraredSupported
                        if (mO["InfraredSupported"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, colItem,
                                "InfraredSupported",
                                mO["InfraredSupported"].ToString(),
                                "name",
                                "IR port exists on this computer");
                    } // InfraredSupported
                    catch (NullReferenceException) { }

                    /*
                     * Manufacturer
                     */
                    try
                    { // Manufacturer
                        if (mO["Manufacturer"] != null)
                            XMLHelper.XmlCreateChildTextNode(doc, colItem,
                                "Manufacturer",
                                mO["Manufacturer"].ToString());
                    } // Manufacturer
                    catch (NullReferenceException) { }

                    /*
                     * Model
                     */
                    try
                    { // Model
                        if (mO["Model"] != null)
                            XMLHelper.XmlCreateChildTextNode(doc, colItem,
                                "Model",
                                mO["Model"].ToString());
                    } // Model
                    catch (NullReferenceException) { }

                    /*
                     * Name
                     */
                    try
                    { // Name
                        if (mO["Name"] != null)
                            XMLHelper.XmlCreateChildTextNode(doc, colItem,
                                "Name",
                                mO["Name"].ToString());
                    } // Name
                    catch (NullReferenceException) { }

                    /*
                     * NumberOfProcessors
                     */
                    try
                    { // NumberOfProcessors
                        if (mO["NumberOfProcessors"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, colItem,
                                "NumberOfProcessors",
                                mO["NumberOfProcessors"].ToString(),
                                "name",
                                "Number of processors");
                    } // NumberOfProcessors
                    catch (NullReferenceException) { }

                    /*
                     * PowerManagementSupported
                     */
                    try
                    { // PowerManagementSupported
                        if (mO["PowerManagementSupported"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, colItem,
                                "PowerManagementSupported",
                                mO["PowerManagementSupported"].ToString(),
                                "name",
                                "Computer can be power-managed");
                    } // PowerManagementSupported
                    catch (NullReferenceException) { }

                    /*
                     * PowerState
                     */
                    try
                    { // PowerState
                        if (mO["PowerState"] != null)
                        { // PowerState
                            // Same pattern as DomainRole: the numeric code is unboxed and
                            // translated before it is written.
                            ushort powerState = (ushort)mO["PowerState"];
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, colItem,
                                "PowerState",
                                WMICodeTranslator.TranslatePowerState(powerState),
                                "name",
                                "Current power state of a computer and its associated operating system");
                        } // PowerState
                    } // PowerState
                    catch (NullReferenceException) { }

                    /*
                     * PowerSupply
                     */
                    try
                    { // PowerSupply
                        if (mO["PowerSupplyState"] != null)
                        { // PowerSupplyState
                            ushort powerSupplyState = (ushort)mO["PowerSupplyState"];
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, colItem,
                                "PowerSupplyState",
                                WMICodeTranslator.TranslatePowerSupplyState(powerSupplyState),
                                "name",
                                "State of the power supply or supplies when last booted");
                        } // PowerSupplyState
                    } // PowerSupply
                    catch (NullReferenceException) { }

                    /*
                     * Status
                     */
                    try
                    { // Status
                        if (mO["Status"] != null)
                            XMLHelper.XmlCreateChildTextNode(doc, colItem,
                                "Status",
                                mO["Status"].ToString());
                    } // Status
                    catch (NullReferenceException) { }

                    /*
                     * SystemType
                     */
                    try
                    { // SystemType
                        if (mO["SystemType"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, colItem,
                                "SystemType",
                                mO["SystemType"].ToString(),
                                "name",
                                "Computer architecture");
                    } // SystemType
                    catch (NullReferenceException) { }

                    /*
                     * ThermalState
                     */
                    try
                    { // ThermalState
                        if (mO["ThermalState"] != null)
                        { // ThermalState
                            ushort thermalState = (ushort)mO["ThermalState"];
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, colItem,
                                "ThermalState",
                                WMICodeTranslator.TranslatePowerSupplyState(thermalState),
                                "name",
                                "Thermal state of the system when last booted");
                        } // ThermalState
                    } // ThermalState
                    catch (NullReferenceException) { }

                    /*
                     * TotalPhysicalMemory
                     */
                    try
                    { // TotalPhysicalMemory
                        // Written as the raw string, with no division and no unit suffix.
                        if (mO["TotalPhysicalMemory"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, colItem,
                                "TotalPhysicalMemory",
                                mO["TotalPhysicalMemory"].ToString(),
                                "name",
                                "Ammount of physical memory installed, bytes");
                    } // TotalPhysicalMemory
                    catch (NullReferenceException) { }

                    /*
                     * UserName
                     */
                    try
                    { // UserName
                        // This single WMI user value is separate from the explorer.exe owner list
                        // appended after all WMI properties.
                        if (mO["UserName"] != null)
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, colItem,
                                "UserName",
                                mO["UserName"].ToString(),
                                "name",
                                "User currently logged on");
                    } // UserName
                    catch (NullReferenceException) { }

                    /*
                     * WakeUpType
                     */
                    try
                    { // WakeUpType
                        if (mO["WakeUpType"] != null)
                        { // WakeUpType
                            ushort wakeUpType = (ushort)mO["WakeUpType"];
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, colItem,
                                "WakeUpType",
                                WMICodeTranslator.TranslateWakeUp(wakeUpType),
                                "name",
                                "Event that causes the system to power up");
                        } // WakeUpType
                    } // WakeUpType
                    catch (NullReferenceException) { }

                    /*
                     * Logged In Users, local admins, connected network adapters
                     */
                    AddLoggedInUserToXML(doc, colItem, loggedInUsers);
                    // Together with the logged-in users call just above, these add LoggedInUsers,
                    // AdminUsers and ConnectedNetworkAdapters in that order after all WMI fields;
                    // each wrapper element is created even when its list is empty.
                    AddLocalAdminUsers(doc, colItem, localAdmins);
                    AddNetworkStatusToXML(doc, colItem, networks);

                    // Sets the postfix of the next instance; it matters only when rootElement
                    // exists.
                    nCount++;
                } // foreach instance found
            } // if there is at least one

            // null if the query returned no instance.
            return doc;
        } // CollectInfo

        /// <summary>
        /// Appends a LoggedInUsers wrapper to root and then, in list order, one text child per user
        /// named LoggedInUsers_1, LoggedInUsers_2 and so on; two users yield children _1 and _2,
        /// and an empty list leaves the wrapper without children.
        /// </summary>
        private static void AddLoggedInUserToXML (XmlDocument xmlDoc, XmlNode root, IEnumerable<string> loggedInUsers)
        {
            var xmlElement = xmlDoc.CreateElement("LoggedInUsers");
            root.AppendChild(xmlElement);
            var currentUsersCounter = 1;
            foreach ( var user in loggedInUsers )
            {
                XMLHelper.XmlCreateChildTextNode(xmlDoc,
                    xmlElement, 
                    $"LoggedInUsers_{currentUsersCounter}",
                    user);
                currentUsersCounter++;
            }
        }

        /// <summary>
        /// Same shape as the logged-in list: an AdminUsers wrapper whose children AdminUsers_1,
        /// AdminUsers_2 and so on each hold one LocalAdmin's Name.
        /// </summary>
        private static void AddLocalAdminUsers(XmlDocument xmlDoc, XmlNode root, IEnumerable<LocalAdmin> admins)
        {
            var xmlElement = xmlDoc.CreateElement("AdminUsers");
            root.AppendChild(xmlElement);
            var adminUsersCounter = 1;
            foreach (var admin in admins)
            {
                XMLHelper.XmlCreateChildTextNode(xmlDoc,
                    xmlElement,
                    $"AdminUsers_{adminUsersCounter}",
                    admin.Name);
                adminUsersCounter++;
            }
        }

        private List<string> GetLoggedInUsers()
        {
            var users = new List<string>();
            ObjectQuery sq = new ObjectQuery("select * from Win32_Process Where Name = \"explorer.exe\"");
            ManagementObjectSearcher searcher = new ManagementObjectSearcher(_OMS, sq);

            foreach (ManagementObject os in searcher.Get())
            {
                // InvokeMethod with an object array copies the method's out parameters back into
                // it, so these two placeholders are overwritten with the user name and the domain.
                String[] args = { "", "" };
                // Convert.ToInt32 turns the boxed return value into an int; only 0 counts as
                // success, and any other status skips this process.
                var returnVal = Convert.ToInt32(os.InvokeMethod("GetOwner", args));
                if (returnVal == 0)
                {
                    users.Add(args[1] + "\\" + args[0]);
                }
            }
             
            return users;
        }

        /// <summary>
        /// Appends a ConnectedNetworkAdapters wrapper and, for each provider string in sequence
        /// order, a child named ConnectedNetworkAdapters_1, _2 and so on.
        /// </summary>
        private static void AddNetworkStatusToXML(XmlDocument xmlDoc, XmlElement root, IEnumerable<string> networks)
        {
            var xmlElement = xmlDoc.CreateElement("ConnectedNetworkAdapters");
            root.AppendChild(xmlElement);
            var connectedNetworkAdaptersCounter = 1;
            foreach (var network in networks)
            {
                var colItem = xmlDoc.CreateElement($"ConnectedNetworkAdapters_{connectedNetworkAdaptersCounter}");
                // InnerXml parses the string as markup instead of escaping it as text, so any
                // elements inside become child nodes, and a string that is not well-formed XML
                // makes this assignment throw XmlException, which nothing here catches.
                colItem.InnerXml = network;
                xmlElement.AppendChild(colItem);

                connectedNetworkAdaptersCounter++;
            }
        }
    }
}
