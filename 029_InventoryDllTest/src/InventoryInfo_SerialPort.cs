/*
 * Reads every Win32_SerialPort instance through WMI and turns the results into XML. It also keeps
 * a set of serial-port strings that callers fill one key at a time. CollectInfo queries the scope
 * _OMS inherited from InventoryInfo_Base and builds one element per port. Each port element gets a
 * child for each property that has a value, and the availability and protocol codes are turned
 * into text by WMICodeTranslator. SetSingleInfo goes the other way, storing a value in the private
 * field that matches a key, and the read-only properties return those fields. The two paths share
 * no state, so collecting never changes the fields.
 */
using System;
using System.Management;
using System.Xml;

namespace InventoryDllTest
{
    public class InventoryInfo_SerialPort : InventoryInfo_Base
    {
        #region Variable

        /// <summary>
        /// The fields start as empty strings, so each property returns "" rather than null until
        /// SetSingleInfo assigns a value for its key.
        /// </summary>
        private string _strAvailability = "";
        private string _strDevID = "";
        private string _strMaxBaudRate = "";
        private string _strName = "";
        private string _strProtocolSupported = "";
        private string _strProviderType = "";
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

        public string MaxBaudRate
        {
            get { return this._strMaxBaudRate; }
        }

        public string Name
        {
            get { return this._strName; }
        }

        public string ProtocolSupported
        {
            get { return this._strProtocolSupported; }
        }

        public string ProviderType
        {
            get { return this._strProviderType; }
        }

        public string Status
        {
            get { return this._strStatus; }
        }

        #endregion

        #region constructor & destructor

        public InventoryInfo_SerialPort()
        {
        }

        /// <summary>
        /// The finalizer is empty, but because it exists the runtime still queues each instance for
        /// finalization before reclaiming it.
        /// </summary>
        ~InventoryInfo_SerialPort()
        {
        }

        #endregion

        #region Overrides method

        /// <summary>
        /// Upper-cases s and compares it with the names of the EInventoryItem_SERIALPORT members.
        /// Each test is a separate if, so a key that matches none leaves every field unchanged, and
        /// a null s throws at ToUpper. Example: ("maxBaudRate", "115200") becomes "MAXBAUDRATE" and
        /// sets MaxBaudRate.
        /// </summary>
        public override void SetSingleInfo(string s, string val)
        {
            s = s.ToUpper();

            if (s == EInventoryItem_SERIALPORT.AVAILABILITY.ToString()) { this._strAvailability = val; }

            if (s == EInventoryItem_SERIALPORT.DEVICEID.ToString()) { this._strDevID = val; }

            if (s == EInventoryItem_SERIALPORT.MAXBAUDRATE.ToString()) { this._strMaxBaudRate = val; }

            if (s == EInventoryItem_SERIALPORT.NAME.ToString()) { this._strName = val; }

            if (s == EInventoryItem_SERIALPORT.PROTOCOLSUPPORTED.ToString()) { this._strProtocolSupported = val; }

            if (s == EInventoryItem_SERIALPORT.PROVIDERTYPE.ToString()) { this._strProviderType = val; }

            if (s == EInventoryItem_SERIALPORT.STATUS.ToString()) { this._strStatus = val; }
        }

        /// <summary>
        /// Returns null when WMI reports no port. With one port, the document element is an ITEM
        /// named SERIALPORT. With several ports, an ITEM root named SERIALPORT holds one ELEMENT
        /// per port, named SERIALPORT 1, SERIALPORT 2 and so on.
        /// </summary>
        public override XmlDocument CollectInfo()
        {
            ObjectQuery _myquery = new ObjectQuery("select * from Win32_SerialPort");
            ManagementObjectSearcher _mySearch = new ManagementObjectSearcher(this._OMS, _myquery);

            XmlDocument xmldoc = null;
            XmlElement xmlelmRoot = null;
            ManagementObjectCollection _nameCol = _mySearch.Get();

            if (_nameCol.Count > 0)
            {
                xmldoc = new XmlDocument();

                // An XmlDocument accepts only one document element, so several ports need a
                // wrapper root.
                if (_nameCol.Count > 1)
                {
                    xmlelmRoot = xmldoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    xmldoc.AppendChild(xmlelmRoot);

                    XMLHelper.XmlSetAttribute(xmldoc, xmlelmRoot, "name", EInventoryItem_WMIClass.SERIALPORT.ToString());
                }

                Int32 iCounter = 1;
                String SpecificInfo = "";
                #region Collect
                foreach (ManagementObject _manObj in _nameCol)
                {
                    XmlElement xmlelmElement = null;

                    // xmlelmRoot is fixed before the loop, so every port takes the same branch.
                    // When there is one port, SpecificInfo stays "".
                    if (xmlelmRoot != null)
                    {
                        xmlelmElement = xmldoc.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
                        SpecificInfo = " " + iCounter.ToString();
                    }
                    else
                    {
                        xmlelmElement = xmldoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    }

                    // Example: with three ports, the second pass has iCounter 2 and gets the name
                    // "SERIALPORT 2".
                    XMLHelper.XmlSetAttribute(xmldoc, xmlelmElement, "name", EInventoryItem_WMIClass.SERIALPORT.ToString() + SpecificInfo);

                    if (xmlelmRoot != null) { xmlelmRoot.AppendChild(xmlelmElement); }
                    else
                    {
                        xmldoc.AppendChild(xmlelmElement);
                    }

                    #region Availability translation
                    // Each property has its own try block, so a NullReferenceException drops only
                    // that child and the loop continues with the next property.
                    try
                    {
                        if (_manObj["Availability"] != null)
                        {
                            // The unboxing cast expects the WMI value to be boxed as UInt16. The
                            // text returned by the translator becomes the node content.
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

                    #region MaxBaudRate

                    try
                    {
                        if (_manObj["MaxBaudRate"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmldoc, xmlelmElement, "MaxBaudRate", _manObj["MaxBaudRate"].ToString(), "name", "Maximum baud rate, bits per second");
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

                    #region ProtocolSupported translation

                    try
                    {
                        if (_manObj["ProtocolSupported"] != null)
                        {
                            // The whole 16-bit value goes to TranslateProtocolSupported, and its
                            // text becomes the node content next to a readable name attribute.
                            UInt16 ProtocolBitmap = (UInt16)_manObj["ProtocolSupported"];
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmldoc, xmlelmElement, "ProtocolSupported", WMICodeTranslator.TranslateProtocolSupported(ProtocolBitmap), "name", "Protocol supported");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    #endregion

                    #region ProviderType

                    try
                    {
                        if (_manObj["ProviderType"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmldoc, xmlelmElement, "ProviderType", _manObj["ProviderType"].ToString(), "name", "Provider type");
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

            // This is null when the query found nothing, so callers must check it before use.
            return xmldoc;
        } 

        #endregion
    }
}
