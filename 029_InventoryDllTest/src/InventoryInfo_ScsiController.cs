/*
 * Queries WMI for SCSI controllers and writes their properties into an XML document. Three numeric
 * codes (availability, protection management and supported protocol) are translated to text
 * through WMICodeTranslator, and the other properties are copied as strings. Zero controllers give
 * null, one gives a document whose root is that controller's ITEM element, and several give an
 * ITEM root with ELEMENT children numbered from 1. The eleven private fields are written only by
 * SetSingleInfo, never by CollectInfo, so the properties and the XML come from separate paths.
 */
using System;
using System.Xml;
using System.Management;


#pragma warning disable IDE1006 // Suppress "Naming rule violation" warning
namespace InventoryDllTest
{
    public class InventoryInfo_ScsiController : InventoryInfo_Base
    {
        private string _strAvailability = "";
        public string Availability
        {
            get { return _strAvailability; }
        }

        private string _strCaption = "";
        public string Caption
        {
            get { return _strCaption; }
        }

        /// <summary>
        /// _strDevID backs the DeviceID property and is set through the DEVICEID key.
        /// </summary>
        private string _strDevID = "";
        public string DeviceID
        {
            get { return _strDevID; }
        }

        private string _strDriverName = "";
        public string DriverName
        {
            get { return _strDriverName; }
        }

        private string _strHardwareVersion = "";
        public string HardwareVersion
        {
            get { return _strHardwareVersion; }
        }

        private string _strManufacturer = "";
        public string Manufacturer
        {
            get { return _strManufacturer; }
        }

        private string _strMaxTransferRate = "";
        public string MaxTransferRate
        {
            get { return _strMaxTransferRate; }
        }

        private string _strName = "";
        public string Name
        {
            get { return _strName; }
        }

        private string _strProtectionManagement = "";
        public string ProtectionManagement
        {
            get { return _strProtectionManagement; }
        }

        private string _strProtocolSupported = "";
        public string ProtocolSupported
        {
            get { return _strProtocolSupported; }
        }

        private string _strStatus = "";
        public string Status
        {
            get { return _strStatus; }
        }

        public InventoryInfo_ScsiController()
        {
        }

        ~InventoryInfo_ScsiController()
        {
        }

        /// <summary>
        /// Compares the upper-cased key against each item name in turn with independent ifs.
        /// "caption" sets Caption, and a key matching no name leaves every field as it was. val is
        /// stored as given.
        /// </summary>
        public override void SetSingleInfo(string s, string val)
        {
            s = s.ToUpper();
            if (s == EInventoryItem_SCSICONTROLLER.AVAILABILITY.ToString())
                _strAvailability = val;
            if (s == EInventoryItem_SCSICONTROLLER.CAPTION.ToString())
                _strCaption = val;
            if (s == EInventoryItem_SCSICONTROLLER.DEVICEID.ToString())
                _strDevID = val;
            if (s == EInventoryItem_SCSICONTROLLER.DRIVERNAME.ToString())
                _strDriverName = val;
            if (s == EInventoryItem_SCSICONTROLLER.HARDWAREVERSION.ToString())
                _strHardwareVersion = val;
            if (s == EInventoryItem_SCSICONTROLLER.MANUFACTURER.ToString())
                _strManufacturer = val;
            if (s == EInventoryItem_SCSICONTROLLER.MAXTRANSFERATE.ToString())
                _strMaxTransferRate = val;
            if (s == EInventoryItem_SCSICONTROLLER.NAME.ToString())
                _strName = val;
            if (s == EInventoryItem_SCSICONTROLLER.PROTECTIONMANAGEMENT.ToString())
                _strProtectionManagement = val;
            if (s == EInventoryItem_SCSICONTROLLER.PROTOCOLSUPPORTED.ToString())
                _strProtocolSupported = val;
            if (s == EInventoryItem_SCSICONTROLLER.STATUS.ToString())
                _strStatus = val;
        }

        public override XmlDocument CollectInfo()
        {
            // Results come from the scope held in _OMS, and the Count of the returned collection
            // decides the XML layout.
            ObjectQuery oq = new ObjectQuery("select * from Win32_SCSIController");
            ManagementObjectSearcher mos = new ManagementObjectSearcher(_OMS, oq);
            XmlDocument xmlReturnDoc = null;
            XmlElement xmlEleRoot = null;
            ManagementObjectCollection moc = mos.Get();

            // With no controllers no document is built, and the method returns null.
            if (moc.Count > 0)
            {
                xmlReturnDoc = new XmlDocument();
                // A shared root is added only for two or more controllers, because a single
                // controller's ITEM element can serve as the document root directly.
                if (moc.Count > 1)
                {
                    xmlEleRoot = xmlReturnDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    xmlReturnDoc.AppendChild(xmlEleRoot);
                    XMLHelper.XmlSetAttribute(xmlReturnDoc, xmlEleRoot, "name", EInventoryItem_WMIClass.SCSICONTROLLER.ToString());

                }

                // i numbers the controllers from 1 in enumeration order. strNewName is set only
                // when a root exists, so a lone controller is named "SCSICONTROLLER" without a
                // suffix.
                int i = 1; string strNewName = "";
                foreach (ManagementObject mo in moc)
                {
                    XmlElement xmlEleMo = null;
                    if (xmlEleRoot != null)
                    {
                        xmlEleMo = xmlReturnDoc.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
                        strNewName = " " + i.ToString();
                    }
                    else
                    {
                        xmlEleMo = xmlReturnDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    }
                    XMLHelper.XmlSetAttribute(xmlReturnDoc, xmlEleMo, "name", EInventoryItem_WMIClass.SCSICONTROLLER.ToString() + strNewName);
                    if (xmlEleRoot != null)
                    {
                        xmlEleRoot.AppendChild(xmlEleMo);
                    }
                    else
                    {
                        xmlReturnDoc.AppendChild(xmlEleMo);
                    }

                    // Transform 'variable value' to 'displayable value'
                    try
                    {
                        // Each property sits in its own try with a null check, so an absent value
                        // simply omits that child. Availability is unboxed as ushort and written
                        // as translated text.
                        if (mo["Availability"] != null)
                        {
                            ushort intAvailability = (ushort)mo["Availability"];
                            XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleMo, "Availability", WMICodeTranslator.TranslateAvailability(intAvailability));
                        }
                    } catch (System.NullReferenceException) {  }

                    try
                    {
                        if (mo["Caption"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleMo, "Caption", mo["Caption"].ToString());
                        }
                    }
                    catch (System.NullReferenceException) { }

                    try
                    {
                        if (mo["DeviceID"] != null)
                        {
                            // Some nodes carry a name attribute with a readable label beside the
                            // value: DeviceID, DriverName, HardwareVersion, MaxTransferRate,
                            // ProtectionManagement and ProtocolSupported. Availability, Caption,
                            // Manufacturer, Name and Status do not.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlReturnDoc, xmlEleMo, "DeviceID", mo["DeviceID"].ToString(), "name", "Device ID");
                        }
                    }
                    catch (System.NullReferenceException) { }

                    try
                    {
                        if (mo["DriverName"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlReturnDoc, xmlEleMo, "DriverName", mo["DriverName"].ToString(), "name", "Driver name");
                        }
                    }
                    catch (System.NullReferenceException) { }

                    try
                    {
                        if (mo["HardwareVersion"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlReturnDoc, xmlEleMo, "HardwareVersion", mo["HardwareVersion"].ToString(), "name", "Hardware version");
                        }
                    }
                    catch (System.NullReferenceException) { }

                    try
                    {
                        if (mo["Manufacturer"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleMo, "Manufacturer", mo["Manufacturer"].ToString());
                        }
                    }
                    catch (System.NullReferenceException) { }

                    try
                    {
                        if (mo["MaxTransferRate"] != null)
                        {
                            // MaxTransferRate is written as the number's text form; only the label
                            // states its unit as bits per second.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlReturnDoc, xmlEleMo, "MaxTransferRate", mo["MaxTransferRate"].ToString(), "name", "Maximum transfer rate, bits per second");
                        }
                    }
                    catch (System.NullReferenceException) { }

                    try
                    {
                        if (mo["Name"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleMo, "Name", mo["Name"].ToString());
                        }
                    }
                    catch (System.NullReferenceException) { }

                    try
                    {
                        if (mo["ProtectionManagement"] != null)
                        {
                            // ProtectionManagement is a numeric code unboxed to ushort and passed
                            // to its own translator, so the XML holds descriptive text rather than
                            // the code.
                            ushort intProtectionManagement = (ushort)mo["ProtectionManagement"];
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlReturnDoc, xmlEleMo, "ProtectionManagement", WMICodeTranslator.TranslateScsiProtectionManagement(intProtectionManagement), "name", "Protecton management");
                        }
                    }
                    catch (System.NullReferenceException) { }

                    try
                    {
                        if (mo["ProtocolSupported"] != null)
                        {
                            // ProtocolSupported follows the same pattern with a separate
                            // translator, giving one labelled text node per controller.
                            ushort intProtocolSupported = (ushort)mo["ProtocolSupported"];
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlReturnDoc, xmlEleMo, "ProtocolSupported", WMICodeTranslator.TranslateProtocolSupported(intProtocolSupported), "name", "Protocol supported");
                        }
                    }
                    catch (System.NullReferenceException) { }

                    try
                    {
                        if (mo["Status"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleMo, "Status", mo["Status"].ToString());
                        }
                    }
                    catch (System.NullReferenceException) { }

                    // The counter advances for every controller, so the numbering has no gaps,
                    // unlike the registry-based product list, where skipped subkeys still advance
                    // the count.
                    i++;
                }
            }

            return xmlReturnDoc;
        }
    }
}
