/*
 * Queries WMI for Win32_Refrigeration instances and turns each one into an XML element of selected
 * properties, translating the numeric Availability code to text through WMICodeTranslator. The
 * shape of the result depends on how many instances are found: none gives null, one gives a single
 * ITEM root, and several give an ITEM root with numbered ELEMENT children. The private fields are
 * filled only by SetSingleInfo; CollectInfo reads straight from WMI and leaves them unchanged.
 */
using System;
using System.Xml;
using System.Management;

#pragma warning disable IDE1006 // Suppress "Naming rule violation" warning
namespace InventoryDllTest
{
    public class InventoryInfo_Refrigeration : InventoryInfo_Base
    {
        private string _strActiveCooling = "";
        public string ActiveCooling
        {
            get { return _strActiveCooling; }
        }

        private string _strAvailability = "";
        public string Availability
        {
            get { return _strAvailability; }
        }

        private string _strDeviceID = "";
        public string DeviceID
        {
            get { return _strDeviceID; }
        }

        private string _strName = "";
        public string Name
        {
            get { return _strName; }
        }

        private string _strPNPDeviceID = "";
        public string PNPDeviceID
        {
            get { return _strPNPDeviceID; }
        }

        private string _strStatus = "";
        public string Status
        {
            get { return _strStatus; }
        }

        public  InventoryInfo_Refrigeration()
        {
        }

        ~InventoryInfo_Refrigeration()
        {
        }

        /// <summary>
        /// Upper-cases the key and assigns val to each field whose item name equals it. For
        /// example, "deviceid" becomes "DEVICEID" and sets DeviceID, while a key matching no name
        /// changes nothing.
        /// </summary>
        public override void SetSingleInfo(string s, string val)
        {
            s = s.ToUpper();
            if (s == EInventoryItem_REFRIGERATION.ACTIVECOOLING.ToString())
                _strActiveCooling = val;
            if (s == EInventoryItem_REFRIGERATION.AVAILABILITY.ToString())
                _strAvailability = val;
            if (s == EInventoryItem_REFRIGERATION.DEVICEID.ToString())
                _strDeviceID = val;
            if (s == EInventoryItem_REFRIGERATION.NAME.ToString())
                _strName = val;
            if (s == EInventoryItem_REFRIGERATION.PNPDEVICEID.ToString())
                _strPNPDeviceID = val;
            if (s == EInventoryItem_REFRIGERATION.STATUS.ToString())
                _strStatus = val;
        }

        public override XmlDocument CollectInfo()
        {
            // The query runs in the scope held in _OMS. Get executes it, and the collection's
            // Count decides the layout below.
            ObjectQuery oq = new ObjectQuery("select * from Win32_Refrigeration");
            ManagementObjectSearcher mos = new ManagementObjectSearcher(_OMS, oq);
            XmlDocument xmlReturnDoc = null;
            XmlElement xmlEleRoot = null;
            ManagementObjectCollection moc = mos.Get();

            // With no instances the method returns null rather than an empty document, so callers
            // must handle null.
            if (moc.Count > 0)
            {
                xmlReturnDoc = new XmlDocument();
                // The wrapping root exists only for two or more devices. With exactly one device,
                // xmlEleRoot stays null and that device's ITEM element becomes the document root
                // itself.
                if (moc.Count > 1)
                {
                    xmlEleRoot = xmlReturnDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    xmlReturnDoc.AppendChild(xmlEleRoot);
                    XMLHelper.XmlSetAttribute(xmlReturnDoc, xmlEleRoot, "name", EInventoryItem_WMIClass.REFRIGERATION.ToString());

                }

                // i starts at 1 and advances once per device, so three devices are named
                // "REFRIGERATION 1" to "REFRIGERATION 3". With one device strNewName stays empty
                // and the name is just "REFRIGERATION".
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
                    XMLHelper.XmlSetAttribute(xmlReturnDoc, xmlEleMo, "name", EInventoryItem_WMIClass.REFRIGERATION.ToString() + strNewName);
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
                        // Each property has its own try and null check, so a missing property
                        // omits only its own child node. ActiveCooling is written as the value's
                        // text plus a readable name attribute.
                        if (mo["ActiveCooling"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlReturnDoc, xmlEleMo, "ActiveCooling", mo["ActiveCooling"].ToString(), "name", "Device provides active cooling");
                        }
                    } catch (System.NullReferenceException) {  }

                    try
                    {
                        if (mo["Availability"] != null)
                        {
                            // Availability arrives as a boxed 16-bit unsigned value. It is unboxed
                            // to ushort and written as the translator's text instead of the raw
                            // number.
                            ushort intAvailability = (ushort)mo["Availability"];
                            XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleMo, "Availability", WMICodeTranslator.TranslateAvailability(intAvailability));
                        }
                    } catch (System.NullReferenceException) {  }

                    try
                    {
                        if (mo["DeviceID"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlReturnDoc, xmlEleMo, "DeviceID", mo["DeviceID"].ToString(), "name", "Device ID");
                        }
                    } catch (System.NullReferenceException) {  }

                    try
                    {
                        if (mo["Name"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleMo, "Name", mo["Name"].ToString());
                        }
                    } catch (System.NullReferenceException) {  }

                    try
                    {
                        if (mo["PNPDeviceID"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlReturnDoc, xmlEleMo, "PNPDeviceID", mo["PNPDeviceID"].ToString(), "name", "Windows Plug and Play device identifier");
                        }
                    } catch (System.NullReferenceException) {  }

                    try
                    {
                        if (mo["Status"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(xmlReturnDoc, xmlEleMo, "Status", mo["Status"].ToString());
                        }
                    } catch (System.NullReferenceException) {  }

                    // The counter advances for every device, so the numbering has no gaps.
                    i++;
                }
            }

            return xmlReturnDoc;
        }
    }
}
