using System;
using System.Management;
using System.Xml;

namespace InventoryDllTest
{
    class XMLHelper
    {
        public static XmlDocument StringToXMLDoc(string s)
        {
            XmlDocument doc = new XmlDocument();
            doc.InnerXml = s;
            return doc;
        }
        /// <summary>
        /// Sets an xml attribute for a given node
        /// </summary>
        /// <param name="doc">The initial xml document that needs the attribute</param>
        /// <param name="node">The xml node you want to add the attribute to</param>
        /// <param name="attributeName">The name of the attribute</param>
        /// <param name="attributeValue">The desired value of the attribute</param>
        public static void XmlSetAttribute(XmlDocument doc, XmlNode node, String attributeName, String attributeValue)
        {
            XmlAttribute attribute = doc.CreateAttribute(attributeName);
            XmlText xtex = doc.CreateTextNode(Trim(attributeValue));
            attribute.AppendChild(xtex);
            node.Attributes.Append(attribute);
        }
        /// <summary>
        /// Creates an xml childnode with a texual value, that has a name, and an attributename, attributevalue
        /// </summary>
        /// <remarks>Note that empty or null childnodecontent values will not create the new childnode.</remarks>
        /// <param name="doc">The xml document that validates the operation</param>
        /// <param name="parent">The object's parent xml element</param>
        /// <param name="nodeName">The name ot the new element</param>
        /// <param name="nodeContent">The new element texture as a string. Note that empty or null strings will not create element</param>
        /// <param name="attributeName">The name of the newly added attribute</param>
        /// <param name="attributeValue">The attribute value.</param>
        /// <returns>The newly added node is returned. If the nodeContent was empty or null, null is returned.</returns>
        public static XmlElement XmlCreateChildTextNodeWithAttribute(XmlDocument doc, XmlElement parent, String nodeName, String nodeContent, String attributeName, String attributeValue)
        {
            String nodeValue = Trim(nodeContent);
            if (IsEmpty(nodeValue))
            {
                return null;
            }
            XmlElement childNode = doc.CreateElement(nodeName);
            XmlText xtex = doc.CreateTextNode(nodeValue);
            parent.AppendChild(childNode);
            childNode.AppendChild(xtex);
            XmlSetAttribute(doc, childNode, attributeName, attributeValue);
            return childNode;
        }
        /// <summary>
        /// Creates Xml childnode
        /// </summary>
        /// <param name="doc">The Xml document that validates the operation</param>
        /// <param name="parent">The gap element or Root element</param>
        /// <param name="nodeName">The tagname associated with this grouping element or new element</param>
        /// <returns></returns>
        public static XmlElement XmlCreateChildNode(XmlDocument doc, XmlElement parent, String nodeName)
        {

            XmlElement childNode = doc.CreateElement(nodeName);
            parent.AppendChild(childNode);
            return childNode;
        }
        /// <summary>
        /// Creates Xml childnode and adds an attribute
        /// </summary>
        /// <param name="doc">The Xml document that validates the operation</param>
        /// <param name="parent">The gap element or Root element</param>
        /// <param name="nodeName">The tagname associated with this grouping element or new element</param>
        /// <param name="attributeName">The name of the newly added attribute</param>
        /// <param name="attributeValue">The attribute value.</param>
        /// <returns>The newly added child node</returns>
        public static XmlElement XmlCreateChildNodeWithAttribute(XmlDocument doc, XmlElement parent, String nodeName, String attributeName, String attributeValue)
        {
            XmlElement childNode = doc.CreateElement(nodeName);
            parent.AppendChild(childNode);
            XmlSetAttribute(doc, childNode, attributeName, attributeValue);
            return childNode;
        }
        /// <summary>
        /// Creates an xml childnode with a texual value
        /// </summary>
        /// <remarks>Note that empty or null childnodecontent values will not create the new childnode.</remarks>
        /// <param name="doc">The xml document that validates the operation</param>
        /// <param name="parent">The object's parent xml element</param>
        /// <param name="nodeName">The name ot the new element</param>
        /// <param name="nodeContent">The new element texture as a string. Note that empty or null strings will not create element</param>
        /// <returns>The newly added node is returned. If the nodeContent was empty or null, null is returned.</returns>
        public static XmlElement XmlCreateChildTextNode(XmlDocument doc, XmlElement parent, String nodeName, String nodeContent)
        {
            String nodeValue = Trim(nodeContent);
            if (IsEmpty(nodeValue))
            {
                return null;
            }
            XmlElement childNode = doc.CreateElement(nodeName);
            XmlText xtex = doc.CreateTextNode(nodeValue);
            parent.AppendChild(childNode);
            childNode.AppendChild(xtex);
            return childNode;
        }
        /// <summary>
        /// trims away leading and trailing whitespaces
        /// </summary>
        /// <param name="src">input string</param>
        /// <returns>trimmed output string</returns>
        private static string Trim(String src)
        {
            src = src.Trim();
            return src;
        }
        /// <summary>
        /// Checks whether a string is null or empty.
        /// </summary>
        /// <param name="str">the input string</param>
        /// <returns></returns>
        private static bool IsEmpty(String str)
        {
            if (str == "null" || Trim(str) == "")
            {
                return true;
            }
            return false;
        }
    }
    /// <summary>
    /// Base class for all the inventory classes.
    /// </summary>
    abstract public class InventoryInfo_Base
    {
        protected ManagementScope _OMS;
        protected XmlElement _rootElem;

        /// <summary>
        /// a public function to access all the environment variables, output an xml structure
        /// </summary>
        /// <returns></returns>
        public abstract XmlDocument CollectInfo();
        /// <summary>
        /// Set some value to one specifice property in the scaned result
        /// </summary>
        public abstract void SetSingleInfo(String s, String val);
        public InventoryInfo_Base() { }

        ~InventoryInfo_Base() { }

        private String Trim(String src)
        {
            String dest = src;
            bool allwhite = true;
            int b = 0;
            for (; b < dest.Length; b++)
            {
                if (dest[b] != ' ')
                {
                    allwhite = false;
                    break;
                }
            }
            if (allwhite) return "";

            int e = dest.Length - 1;
            for (; e >= 0; e--)
            {
                if (dest[e] != ' ') break;
            }
            return (dest.Substring(b, (e - b + 1)));
        }
    }

    /// <summary>
    /// Pointers such as mouse and other pointing devices will have a PointingDevice instance 
    /// generated.
    /// </summary>
    public class InventoryInfo_PointingDevice : InventoryInfo_Base
    {
        private String _strAvailability = "";
        private String _strDevID = "";
        private String _strDevInter = "";
        private String _strHardType = "";
        private String _strMan = "";
        private String _strName = "";
        private String _strNumButton = "";
        private String _strType = "";
        private String _strRes = "";
        private String _strSampleRate = "";
        private String _strStatus = "";
        /// <summary>
        /// Gets the Pointing device avaliability
        /// </summary>
        public String Availability
        {
            get { return _strAvailability; }
        }
        /// <summary>
        /// Gets the Pointing device ID
        /// </summary>
        public String DeviceID
        {
            get { return _strDevID; }
        }
        /// <summary>
        /// Gets the device interface
        /// </summary>
        public String DeviceInterface
        {
            get { return _strDevInter; }
        }
        /// <summary>
        /// Gets the hardware type
        /// </summary>
        public String HardwareType
        {
            get { return _strHardType; }
        }
        /// <summary>
        /// Gets the device manufacturer
        /// </summary>
        public String Manufacturer
        {
            get { return _strMan; }
        }
        /// <summary>
        /// Gets the device name
        /// </summary>
        public String Name
        {
            get { return _strName; }
        }
        /// <summary>
        /// Gets the number of buttons this device has
        /// </summary>
        public String NumberOfButtons
        {
            get { return _strNumButton; }
        }
        /// <summary>
        /// Gets the pointing device type
        /// </summary>
        public String PointingType
        {
            get { return _strType; }
        }
        /// <summary>
        /// Gets the device resolution
        /// </summary>
        public String Resolution
        {
            get { return _strRes; }
        }
        /// <summary>
        /// Gets the pointing device sample sampling rate
        /// </summary>
        public String SampleRate
        {
            get { return _strSampleRate; }
        }
        /// <summary>
        /// Gets teh pointing device status
        /// </summary>
        public String Status
        {
            get { return _strStatus; }
        }
        /// <summary>
        /// Default Constructor
        /// </summary>
        public InventoryInfo_PointingDevice()
        { }
        /// <summary>
        /// Destructor
        /// </summary>
        ~InventoryInfo_PointingDevice()
        { }
        /// <summary>
        /// Sets the property matching the given element name to the given value
        /// </summary>
        public override void SetSingleInfo(String s, String val)
        {
            s = s.ToUpper();
            if (s == EInventoryItem_POINTINGDEVICE.AVAILABILITY.ToString())
            {
                this._strAvailability = val;
            }
            if (s == EInventoryItem_POINTINGDEVICE.DEVICEID.ToString())
            {
                this._strDevID = val;
            }
            if (s == EInventoryItem_POINTINGDEVICE.DEVICEINTERFACE.ToString())
            {
                this._strDevInter = val;
            }
            if (s == EInventoryItem_POINTINGDEVICE.HARDWARETYPE.ToString())
            {
                this._strHardType = val;
            }
            if (s == EInventoryItem_POINTINGDEVICE.MANUFACTURER.ToString())
            {
                this._strMan = val;
            }
            if (s == EInventoryItem_POINTINGDEVICE.NAME.ToString())
            {
                this._strName = val;
            }
            if (s == EInventoryItem_POINTINGDEVICE.NUMBEROFBUTTONS.ToString())
            {
                this._strNumButton = val;
            }
            if (s == EInventoryItem_POINTINGDEVICE.RESOLUTION.ToString())
            {
                this._strRes = val;
            }
            if (s == EInventoryItem_POINTINGDEVICE.SAMPLERATE.ToString())
            {
                this._strSampleRate = val;
            }
            if (s == EInventoryItem_POINTINGDEVICE.STATUS.ToString())
            {
                this._strStatus = val;
            }
            if (s == EInventoryItem_POINTINGDEVICE.TYPE.ToString() || s == "POINTINGTYPE")
            {
                this._strType = val;
            }
        }
        /// <summary>
        /// Overriden collect information function
        /// </summary>
        /// <returns></returns>
        public override XmlDocument CollectInfo()
        {
            XmlDocument theDoc = null;
            ObjectQuery whatQuery = new ObjectQuery("select * from Win32_PointingDevice");
            ManagementObjectSearcher searchResult = new ManagementObjectSearcher(_OMS, whatQuery);

            ManagementObjectCollection Objresult = searchResult.Get();
            Objresult = searchResult.Get();
            try
            {
                int _ = Objresult.Count;
            }
            catch (ManagementException)
            {
                return null;
            }
            XmlElement grpElem = null;
            if (Objresult.Count > 0)
            {
                theDoc = new XmlDocument();

                if (Objresult.Count > 1)
                {
                    grpElem = theDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    theDoc.AppendChild(grpElem);
                    XMLHelper.XmlSetAttribute(theDoc, grpElem, "name", EInventoryItem_WMIClass.POINTINGDEVICE.ToString());

                }
                int nIndex = 1;
                string temp = "";
                foreach (ManagementObject obj in Objresult)
                {
                    if (grpElem != null)
                    {
                        _rootElem = theDoc.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
                        temp = " " + nIndex.ToString();
                    }
                    else
                    {
                        _rootElem = theDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    }
                    XMLHelper.XmlSetAttribute(theDoc, _rootElem, "name", EInventoryItem_WMIClass.POINTINGDEVICE.ToString() + temp);
                    if (grpElem != null)
                    {
                        grpElem.AppendChild(_rootElem);
                    }
                    else
                    {
                        theDoc.AppendChild(_rootElem);
                    }
                    try { if (obj["Availability"] != null) { ushort MIAvailability = (ushort)obj["Availability"]; XMLHelper.XmlCreateChildTextNode(theDoc, _rootElem, "Availability", WMICodeTranslator.TranslateAvailability(MIAvailability)); } } catch (NullReferenceException) { }
                    try { if (obj["DeviceID"] != null) { XMLHelper.XmlCreateChildTextNodeWithAttribute(theDoc, _rootElem, "DeviceID", obj["DeviceID"].ToString(), "name", "Device ID"); } } catch (NullReferenceException) { }

                    try { if (obj["DeviceInterface"] != null) { ushort MouseInterface = (ushort)obj["DeviceInterface"]; XMLHelper.XmlCreateChildTextNodeWithAttribute(theDoc, _rootElem, "DeviceInterface", WMICodeTranslator.TranslateMouseInterface(MouseInterface), "name", "Device interface"); } } catch (NullReferenceException) { }
                    try { if (obj["HardwareType"] != null) { XMLHelper.XmlCreateChildTextNodeWithAttribute(theDoc, _rootElem, "HardwareType", obj["HardwareType"].ToString(), "name", "Hardware type"); } } catch (NullReferenceException) { }
                    try { if (obj["Manufacturer"] != null) { XMLHelper.XmlCreateChildTextNode(theDoc, _rootElem, "Manufacturer", obj["Manufacturer"].ToString()); } } catch (NullReferenceException) { }
                    try { if (obj["Name"] != null) { XMLHelper.XmlCreateChildTextNode(theDoc, _rootElem, "Name", obj["Name"].ToString()); } } catch (NullReferenceException) { }
                    try { if (obj["NumberOfButtons"] != null) { XMLHelper.XmlCreateChildTextNodeWithAttribute(theDoc, _rootElem, "NumberOfButtons", obj["NumberOfButtons"].ToString(), "name", "Number of buttons"); } } catch (NullReferenceException) { }
                    try { if (obj["PointingType"] != null) { ushort MousePointingType = (ushort)obj["PointingType"]; XMLHelper.XmlCreateChildTextNodeWithAttribute(theDoc, _rootElem, "PointingType", WMICodeTranslator.TranslateMouseType(MousePointingType), "name", "Pointing device type"); } } catch (NullReferenceException) { }
                    try { if (obj["Resolution"] != null) { XMLHelper.XmlCreateChildTextNode(theDoc, _rootElem, "Resolution", obj["Resolution"].ToString()); } } catch (NullReferenceException) { }
                    try { if (obj["SampleRate"] != null) { XMLHelper.XmlCreateChildTextNodeWithAttribute(theDoc, _rootElem, "SampleRate", obj["SampleRate"].ToString(), "name", "Sampling rate, Hz"); } } catch (NullReferenceException) { }
                    try { if (obj["Status"] != null) { XMLHelper.XmlCreateChildTextNode(theDoc, _rootElem, "Status", obj["Status"].ToString()); } } catch (NullReferenceException) { }

                    nIndex++;
                }
            }
            return theDoc;
        }
    }
}
