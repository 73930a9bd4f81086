/*
 * Reads every video controller that WMI reports through the base class's _OMS scope and turns each
 * one into XML, and rebuilds an instance's fields from such XML one name/value pair at a time.
 * CollectInfo writes child elements named after the WMI properties, and SetSingleInfo upper-cases
 * an incoming name and matches it against the EInventoryItem_VIDEOADAPTER member names. The output
 * and input therefore line up: a "DriverVersion" element read back by
 * InventoryManager.DecodeInventoriesFromXml lands in DriverVersion. Instances filled this way are
 * read through the get-only properties, which return "" for anything never set.
 */
using System;
using System.Management;
using System.Xml;

namespace InventoryDllTest
{
    /// <summary>
    /// Holds one video adapter's values as strings, whether they were taken live from WMI or parsed
    /// from stored XML.
    /// </summary>
    public class InventoryInfo_VideoAdapter : InventoryInfo_Base
    {
        #region MEMBERS

        /// <summary>
        /// Every field starts as "" rather than null, so a property whose element was missing from
        /// the XML reads as an empty string.
        /// </summary>
        private String _strAdapterDACType = "";
        private String _strAdapterRAM = "";
        private String _strAvailability = "";
        private String _strCurrentRefreshRate = "";
        private String _strDescription = "";
        private String _strDeviceID = "";
        private String _strDriverDate = "";
        private String _strDriverVersion = "";
        private String _strMaxRefreshRate = "";
        private String _strMinRefreshRate = "";
        private String _strMonochrome = "";
        private String _strName = "";
        private String _strProtocolSupported = "";
        private String _strStatus = "";
        private String _strVideoArchitecture = "";
        private String _strVideoMemoryType = "";
        private String _strVideoModeDescription = "";
        private String _strVideoProcessor = "";
	    
        #endregion
        #region PROPERTIES

        public String AdapterDACType { get { return _strAdapterDACType; } }
        public String AdapterRAM { get { return _strAdapterRAM; } }
        public String Availability { get { return _strAvailability; } }
        public String CurrentRefreshRate { get { return _strCurrentRefreshRate; } }
        public String Description { get { return _strDescription; } }
        public String DeviceID { get { return _strDeviceID; } }
        public String DriverDate { get { return _strDriverDate; } }
        public String DriverVersion { get { return _strDriverVersion; } }
        public String MaxRefreshRate { get { return _strMaxRefreshRate; } }
        public String MinRefreshRate { get { return _strMinRefreshRate; } }
        public String Monochrome { get { return _strMonochrome; } }
        public String Name { get { return _strName; } }
        public String ProtocolSupported { get { return _strProtocolSupported; } }
        public String Status { get { return _strStatus; } }
        public String VideoArchitecture { get { return _strVideoArchitecture; } }
        public String VideoMemoryType { get { return _strVideoMemoryType; } }
        public String VideoModeDescription { get { return _strVideoModeDescription; } }
        public String VideoProcessor { get { return _strVideoProcessor; } }
        
        #endregion
        #region METHODS

        public InventoryInfo_VideoAdapter()
        {
        }

        ~InventoryInfo_VideoAdapter()
        {
        }
        /// <summary>
        /// Stores val in the field whose enum name equals s after upper-casing, and ignores names
        /// that match nothing. Each test runs independently, so a repeated name overwrites the
        /// earlier value. For example, ("videoMemoryType", "SDRAM") becomes "VIDEOMEMORYTYPE" and
        /// sets _strVideoMemoryType. s must not be null, because ToUpper is called on it.
        /// </summary>
        public override void SetSingleInfo(string s, string val)
        {
            // The element names that CollectInfo writes are mixed case ("AdapterRAM"), while the
            // enum names are upper case, so both sides are compared in upper case.
            s = s.ToUpper();
            if (s.Equals(EInventoryItem_VIDEOADAPTER.ADAPTERDACTYPE.ToString())) { _strAdapterDACType = val; }
            if (s.Equals(EInventoryItem_VIDEOADAPTER.ADAPTERRAM.ToString())) { _strAdapterRAM = val; }
            if (s.Equals(EInventoryItem_VIDEOADAPTER.AVAILABILITY.ToString())) { _strAvailability = val; }
            if (s.Equals(EInventoryItem_VIDEOADAPTER.CURRENTREFRESHRATE.ToString())) { _strCurrentRefreshRate = val; }
            if (s.Equals(EInventoryItem_VIDEOADAPTER.DESCRIPTION.ToString())) { _strDescription = val; }
            if (s.Equals(EInventoryItem_VIDEOADAPTER.DEVICEID.ToString())) { _strDeviceID = val; }
            if (s.Equals(EInventoryItem_VIDEOADAPTER.DRIVERDATE.ToString())) { _strDriverDate = val; }
            if (s.Equals(EInventoryItem_VIDEOADAPTER.DRIVERVERSION.ToString())) { _strDriverVersion = val; }
            if (s.Equals(EInventoryItem_VIDEOADAPTER.MAXREFRESHRATE.ToString())) { _strMaxRefreshRate = val; }
            if (s.Equals(EInventoryItem_VIDEOADAPTER.MINREFRESHRATE.ToString())) { _strMinRefreshRate = val; }
            if (s.Equals(EInventoryItem_VIDEOADAPTER.MONOCHROME.ToString())) { _strMonochrome = val; }
            if (s.Equals(EInventoryItem_VIDEOADAPTER.NAME.ToString())) { _strName = val; }
            if (s.Equals(EInventoryItem_VIDEOADAPTER.PROTOCOLSUPPORTED.ToString())) { _strProtocolSupported = val; }
            if (s.Equals(EInventoryItem_VIDEOADAPTER.STATUS.ToString())) { _strStatus = val; }
            if (s.Equals(EInventoryItem_VIDEOADAPTER.VIDEOARCHITECTURE.ToString())) { _strVideoArchitecture = val; }
            if (s.Equals(EInventoryItem_VIDEOADAPTER.VIDEOMEMORYTYPE.ToString())) { _strVideoMemoryType = val; }
            if (s.Equals(EInventoryItem_VIDEOADAPTER.VIDEOMODEDESCRIPTION.ToString())) { _strVideoModeDescription = val; }
            if (s.Equals(EInventoryItem_VIDEOADAPTER.VIDEOPROCESSOR.ToString())) { _strVideoProcessor = val; }
        }
        /// <summary>
        /// Returns null when WMI reports no video controller. Otherwise it returns a document whose
        /// root is either the single adapter's ITEM element or, when there are several adapters, an
        /// ITEM wrapper that holds one ELEMENT per adapter.
        /// </summary>
        public override XmlDocument CollectInfo()
        {
            // Selects all properties, so every property read below can be indexed on each result
            // object.
            ObjectQuery wmiquery = new ObjectQuery("select * from Win32_VideoController");
            ManagementObjectSearcher moSearcher = new ManagementObjectSearcher(this._OMS, wmiquery);
            XmlDocument xmlDoc = null;
            XmlElement xmlCollection = null;
            // Get runs the query once, and the resulting collection serves both for the counts and
            // for the loop.
            ManagementObjectCollection moc = moSearcher.Get();
            // With zero results xmlDoc stays null, and that null is what the method returns.
            if (moc.Count > 0)
            {
                xmlDoc = new XmlDocument();
                // An XmlDocument can hold only one root element, so two or more adapters need a
                // common ITEM parent. That parent carries the name attribute VIDEOADAPTER, which
                // the decoder uses to pick the class.
                if (moc.Count > 1)
                {
                    xmlCollection = xmlDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    xmlDoc.AppendChild(xmlCollection);
                    XMLHelper.XmlSetAttribute(xmlDoc, xmlCollection, "name", EInventoryItem_WMIClass.VIDEOADAPTER.ToString());
                }
                // item numbers the adapters from 1. number stays "" when there is only one
                // adapter, so its name is plain "VIDEOADAPTER". With two adapters the names become
                // "VIDEOADAPTER 1" and "VIDEOADAPTER 2".
                int item = 1;
                string number = "";
                foreach (ManagementObject mo in moc)
                {
                    XmlElement xmlItem = null;
                    // A non-null xmlCollection marks the several-adapter layout in this step and
                    // again when the element is attached below.
                    if (xmlCollection != null)
                    {
                        xmlItem = xmlDoc.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
                        number = " " + item.ToString();
                    }
                    else 
                    {
                        xmlItem = xmlDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    }
                    XMLHelper.XmlSetAttribute(xmlDoc, xmlItem, "name", EInventoryItem_WMIClass.VIDEOADAPTER.ToString() + number);
                    // In the several-adapter layout the element goes under the wrapper; otherwise
                    // it becomes the document root.
                    if (xmlCollection != null)
                    {
                        xmlCollection.AppendChild(xmlItem);
                    }
                    else
                    {
                        xmlDoc.AppendChild(xmlItem);
                    }
                    // Each property is read in its own try block, so a NullReferenceException on
                    // one property skips only that element. Any other exception type leaves
                    // CollectInfo.
                    try
                    {
                        // Properties that WMI leaves unset come back null and produce no child
                        // element, so the matching field stays "" after the XML is read back.
                        if (mo["AdapterDACType"] != null)
                        {
                            // The "name" attribute carries a human-readable label. Only the
                            // element name and its text matter to SetSingleInfo.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, xmlItem, "AdapterDACType", mo["AdapterDACType"].ToString(), "name", "Adapter DAC type");
                        }
                    }
                    catch (NullReferenceException) { };

                    try
                    {
                        if (mo["AdapterRAM"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, xmlItem, "AdapterRAM", mo["AdapterRAM"].ToString(), "name", "Ammount of onboard RAM, bytes");
                        }
                    }
                    catch (NullReferenceException) { };

                    try
                    {
                        if (mo["Availability"] != null)
                        {
                            // Availability is written as its raw WMI value with no label, unlike
                            // ProtocolSupported and the other coded values further down, which are
                            // translated first.
                            XMLHelper.XmlCreateChildTextNode(xmlDoc, xmlItem, "Availability", mo["Availability"].ToString());
                        }
                    }
                    catch (NullReferenceException) { };

                    try
                    {
                        if (mo["CurrentRefreshRate"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, xmlItem, "CurrentRefreshRate", mo["CurrentRefreshRate"].ToString(), "name", "Current refresh rate, Hz");
                        }
                    }
                    catch (NullReferenceException) { };

                    try
                    {
                        if (mo["Description"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(xmlDoc, xmlItem, "Description", mo["Description"].ToString());
                        }
                    }
                    catch (NullReferenceException) { };

                    try
                    {
                        if (mo["DeviceID"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, xmlItem, "DeviceID", mo["DeviceID"].ToString(), "name", "Device ID");
                        }
                    }
                    catch (NullReferenceException) { };

                    try
                    {
                        if (mo["DriverDate"] != null)
                        {
                            // The raw WMI date string is passed through
                            // WMICodeTranslator.TranslateDate, so the stored DriverDate is that
                            // translated text.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, xmlItem, "DriverDate", WMICodeTranslator.TranslateDate(mo["DriverDate"].ToString()), "name", "Driver date");
                        }
                    }
                    catch (NullReferenceException) { };

                    try
                    {
                        if (mo["DriverVersion"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, xmlItem, "DriverVersion", mo["DriverVersion"].ToString(), "name", "Driver version");
                        }
                    }
                    catch (NullReferenceException) { };

                    try
                    {
                        if (mo["MaxRefreshRate"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, xmlItem, "MaxRefreshRate", mo["MaxRefreshRate"].ToString(), "name", "Maximum refresh rate, Hz");
                        }
                    }
                    catch (NullReferenceException) { };

                    try
                    {
                        if (mo["MinRefreshRate"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, xmlItem, "MinRefreshRate", mo["MinRefreshRate"].ToString(), "name", "Minimum refresh rate, Hz");
                        }
                    }
                    catch (NullReferenceException) { };

                    try
                    {
                        if (mo["Monochrome"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(xmlDoc, xmlItem, "Monochrome", mo["Monochrome"].ToString());
                        }
                    }
                    catch (NullReferenceException) { };

                    try
                    {
                        if (mo["Name"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(xmlDoc, xmlItem, "Name", mo["Name"].ToString());
                        }
                    }
                    catch (NullReferenceException) { };

                    try
                    {
                        if (mo["ProtocolSupported"] != null)
                        {
                            // Unboxing with (UInt16) needs the property value to be boxed as
                            // exactly UInt16. Any other boxed type throws InvalidCastException,
                            // which the catch below does not handle.
                            UInt16 code = (UInt16)mo["ProtocolSupported"];
                            // The translated text, not the numeric code, becomes the element
                            // value, so SetSingleInfo later stores the text in
                            // _strProtocolSupported.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, xmlItem, "ProtocolSupported", WMICodeTranslator.TranslateProtocolSupported(code), "name", "Protocol supported");
                        }
                    }
                    catch (NullReferenceException) { };

                    try
                    {
                        if (mo["Status"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(xmlDoc, xmlItem, "Status", mo["Status"].ToString());
                        }
                    }
                    catch (NullReferenceException) { };

                    try
                    {
                        if (mo["VideoArchitecture"] != null)
                        {
                            // The same unboxing rule applies here. The value is translated by
                            // TranslateVideoArchitecture before it is written.
                            UInt16 code = (UInt16)mo["VideoArchitecture"];
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, xmlItem, "VideoArchitecture", WMICodeTranslator.TranslateVideoArchitecture(code), "name", "Video architecture");
                        }
                    }
                    catch (NullReferenceException) { };

                    try
                    {
                        if (mo["VideoMemoryType"] != null)
                        {
                            // The same unboxing rule applies here. The value is translated by
                            // TranslateVideoMemoryType before it is written.
                            UInt16 code = (UInt16)mo["VideoMemoryType"];
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, xmlItem, "VideoMemoryType", WMICodeTranslator.TranslateVideoMemoryType(code), "name", "Video memory type");
                        }
                    }
                    catch (NullReferenceException) { };

                    try
                    {
                        if (mo["VideoModeDescription"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, xmlItem, "VideoModeDescription", mo["VideoModeDescription"].ToString(), "name", "Video mode description");
                        }
                    }
                    catch (NullReferenceException) { };

                    try
                    {
                        if (mo["VideoProcessor"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, xmlItem, "VideoProcessor", mo["VideoProcessor"].ToString(), "name", "Video processor");
                        }
                    }
                    catch (NullReferenceException) { };
                    // The counter advances for every adapter, but it only shows up in names when
                    // the wrapper exists.
                    item++;
                }
            }
            // This is either null, from the zero-result case, or a document holding at least one
            // adapter element.
            return xmlDoc;
        }
        
        #endregion
    }
}
