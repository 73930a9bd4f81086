/*
 * Collects every Win32_USBController instance through WMI into an XML fragment. It also keeps five
 * controller strings that callers set by key. CollectInfo runs the query on the inherited _OMS
 * scope, builds one element per controller and adds a child for each non-null property. The
 * Availability code is turned into text through WMICodeTranslator. SetSingleInfo and the read-only
 * properties use only the private fields, which CollectInfo never updates.
 */
using System;
using System.Management;
using System.Xml;

namespace InventoryDllTest
{
    public class InventoryInfo_UsbController : InventoryInfo_Base
    {
        #region Variable

        /// <summary>
        /// Each field starts as "", so the properties return empty strings until SetSingleInfo
        /// assigns them.
        /// </summary>
        private string _strAvailability = "";
        private string _strDevID = "";
        private string _strManufacturer = "";
        private string _strName = "";
        private string _strStatus = "";

        #endregion

        #region Property

        public string Availability
        {
            get { return this._strAvailability; }
        }

        public string DeviceID
        {
            get { return this._strDevID; }
        }

        public string Manufacturer
        {
            get { return this._strManufacturer; }
        }

        public string Name
        {
            get { return this._strName; }
        }

        public string Status
        {
            get { return this._strStatus; }
        }

        #endregion

        #region constructor & destructor

        public InventoryInfo_UsbController()
        {
        }

        /// <summary>
        /// The finalizer is empty, yet declaring it still sends each instance through finalization.
        /// </summary>
        ~InventoryInfo_UsbController()
        {
        }

        #endregion

        #region Overrides method

        /// <summary>
        /// s is upper-cased and compared with the EInventoryItem_USBCONTROLLER member names. An
        /// unmatched key changes nothing, and a null s throws. Example: ("status", "OK") becomes
        /// "STATUS" and sets Status.
        /// </summary>
        public override void SetSingleInfo(string s, string val)
        {
            s = s.ToUpper();

            if (s == EInventoryItem_USBCONTROLLER.AVAILABILITY.ToString()) { this._strAvailability = val; }

            if (s == EInventoryItem_USBCONTROLLER.DEVICEID.ToString()) { this._strDevID = val; }

            if (s == EInventoryItem_USBCONTROLLER.MANUFACTURER.ToString()) { this._strManufacturer = val; }

            if (s == EInventoryItem_USBCONTROLLER.NAME.ToString()) { this._strName = val; }

            if (s == EInventoryItem_USBCONTROLLER.STATUS.ToString()) { this._strStatus = val; }
        }

        /// <summary>
        /// Returns null when no USB controller is found. With one controller, its ITEM element is
        /// the document element. With several, an ITEM root named USBCONTROLLER holds ELEMENT
        /// children named USBCONTROLLER 1, USBCONTROLLER 2 and so on.
        /// </summary>
        public override XmlDocument CollectInfo()
        {
            ObjectQuery _myquery = new ObjectQuery("select * from Win32_USBController");
            ManagementObjectSearcher _mySearch = new ManagementObjectSearcher(this._OMS, _myquery);

            XmlDocument xmldoc = null;
            XmlElement xmlelmRoot = null;
            ManagementObjectCollection _nameCol = _mySearch.Get();

            if (_nameCol.Count > 0)
            {
                xmldoc = new XmlDocument();

                // The root is created only for several results, because an XmlDocument holds just
                // one document element.
                if (_nameCol.Count > 1)
                {
                    xmlelmRoot = xmldoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    xmldoc.AppendChild(xmlelmRoot);

                    XMLHelper.XmlSetAttribute(xmldoc, xmlelmRoot, "name", EInventoryItem_WMIClass.USBCONTROLLER.ToString());
                }

                Int32 iCounter = 1;
                String SpecificInfo = "";
                #region Collect
                foreach (ManagementObject _manObj in _nameCol)
                {
                    XmlElement xmlelmElement = null;

                    if (xmlelmRoot != null)
                    {
                        xmlelmElement = xmldoc.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
                        // Example: the second controller of several is named "USBCONTROLLER 2". A
                        // single controller has no number in its name.
                        SpecificInfo = " " + iCounter.ToString();
                    }
                    else
                    {
                        xmlelmElement = xmldoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    }

                    XMLHelper.XmlSetAttribute(xmldoc, xmlelmElement, "name", EInventoryItem_WMIClass.USBCONTROLLER.ToString() + SpecificInfo);

                    if (xmlelmRoot != null) { xmlelmRoot.AppendChild(xmlelmElement); }
                    else
                    {
                        xmldoc.AppendChild(xmlelmElement);
                    }

                    #region Availability translation

                    // Each property has its own try block, so a NullReferenceException drops only
                    // that node and the remaining properties are still written.
                    try
                    {
                        if (_manObj["Availability"] != null)
                        {
                            // The cast expects the value to be boxed as UInt16. The translated
                            // text is stored instead of the code.
                            UInt16 AvailabilityCode = (UInt16)_manObj["Availability"];
                            XMLHelper.XmlCreateChildTextNode(xmldoc, xmlelmElement, "Availability", WMICodeTranslator.TranslateAvailability(AvailabilityCode));
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    #endregion

                    #region DeviceID

                    try
                    {
                        if (_manObj["DeviceID"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmldoc, xmlelmElement, "DeviceID", _manObj["DeviceID"].ToString(), "name", "Device ID");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    #endregion

                    #region Manufacturer

                    try
                    {
                        if (_manObj["Manufacturer"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(xmldoc, xmlelmElement, "Manufacturer", _manObj["Manufacturer"].ToString());
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    #endregion

                    #region Name

                    try
                    {
                        if (_manObj["Name"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(xmldoc, xmlelmElement, "Name", _manObj["Name"].ToString());
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    #endregion

                    #region Status

                    try
                    {
                        if (_manObj["Status"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(xmldoc, xmlelmElement, "Status", _manObj["Status"].ToString());
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    #endregion

                    iCounter++;
                } 
                #endregion
            }

            // This is null when the query returned no controller.
            return xmldoc;
        } 

        #endregion
    }
}
