/*
 * Collects every Win32_SystemEnclosure instance through WMI into an XML fragment. It also keeps a
 * set of enclosure strings that callers set by key. CollectInfo runs the query on the _OMS scope
 * inherited from InventoryInfo_Base and builds one element per enclosure. Each element gets a
 * child for each non-null property. Unlike the serial-port, sound and USB collectors, it
 * translates no codes: each value is written with its own ToString. Several nodes also carry a
 * readable description in a name attribute. SetSingleInfo fills the private fields behind the
 * read-only properties, and those fields are separate from the XML that CollectInfo produces.
 */
using System;
using System.Xml;
using System.Management;


namespace InventoryDllTest
{
    public class InventoryInfo_SystemEnclosure : InventoryInfo_Base
    {
        #region Variable

        /// <summary>
        /// There are eleven fields, and each starts as "". A property returns an empty string until
        /// SetSingleInfo stores a value for its key.
        /// </summary>
        private string _strAudibleAlarm = "";
        private string _strCableManagementStrategy = "";
        private string _strHeatGeneration = "";
        private string _strLockPresent = "";
        private string _strManufacturer = "";
        private string _strModel = "";
        private string _strName = "";
        private string _strNumberOfPowerCords = "";
        private string _strStatus = "";
        private string _strTag = "";
        private string _strVisibleAlarm = "";

        #endregion

        #region Property

        public string AudibleAlarm
        {
            get { return this._strAudibleAlarm; }
        }

        public string CableManagementStrategy
        {
            get { return this._strCableManagementStrategy; }
        }

        public string HeatGeneration
        {
            get { return this._strHeatGeneration; }
        }

        public string LockPresent
        {
            get { return this._strLockPresent; }
        }

        public string Manufacturer
        {
            get { return this._strManufacturer; }
        }

        public string Model
        {
            get { return this._strModel; }
        }

        public string Name
        {
            get { return this._strName; }
        }

        public string NumberOfPowerCords
        {
            get { return this._strNumberOfPowerCords; }
        }

        public string Status
        {
            get { return this._strStatus; }
        }

        public string Tag
        {
            get { return this._strTag; }
        }

        public string VisibleAlarm
        {
            get { return this._strVisibleAlarm; }
        }

        #endregion

        #region constructor & destructor

        public InventoryInfo_SystemEnclosure()
        {
        }

        /// <summary>
        /// The finalizer is empty, but because it is declared, the runtime still finalizes each
        /// instance before freeing it.
        /// </summary>
        ~InventoryInfo_SystemEnclosure()
        {
        }

        #endregion

        #region Overrides method

        /// <summary>
        /// Upper-cases s and compares it with the name of each EInventoryItem_SYSTEMENCLOSURE
        /// member. The comparisons are separate ifs, so an unmatched key leaves all fields as they
        /// were, and a null s throws at ToUpper. Example: ("Tag", "A1") becomes "TAG" and sets Tag
        /// to "A1".
        /// </summary>
        public override void SetSingleInfo(string s, string val)
        {
            s = s.ToUpper();

            if (s == EInventoryItem_SYSTEMENCLOSURE.AUDIBLEALARM.ToString()) { this._strAudibleAlarm = val; }

            if (s == EInventoryItem_SYSTEMENCLOSURE.CABLEMANAGEMENTSTRATEGY.ToString()) { this._strCableManagementStrategy = val; }

            if (s == EInventoryItem_SYSTEMENCLOSURE.HEATGENERATION.ToString()) { this._strHeatGeneration = val; }

            if (s == EInventoryItem_SYSTEMENCLOSURE.LOCKPRESENT.ToString()) { this._strLockPresent = val; }

            if (s == EInventoryItem_SYSTEMENCLOSURE.MANUFACTURER.ToString()) { this._strManufacturer = val; }

            if (s == EInventoryItem_SYSTEMENCLOSURE.MODEL.ToString()) { this._strModel = val; }

            if (s == EInventoryItem_SYSTEMENCLOSURE.NAME.ToString()) { this._strName = val; }

            if (s == EInventoryItem_SYSTEMENCLOSURE.NUMBEROFPOWERCHORDS.ToString()) { this._strNumberOfPowerCords = val; }
            
            if (s == EInventoryItem_SYSTEMENCLOSURE.STATUS.ToString()) { this._strStatus = val; }

            if (s == EInventoryItem_SYSTEMENCLOSURE.TAG.ToString()) { this._strTag = val; }

            if (s == EInventoryItem_SYSTEMENCLOSURE.VISIBLEALARM.ToString()) { this._strVisibleAlarm = val; }            
        }

        /// <summary>
        /// Returns null when WMI returns no enclosure. With one enclosure, the document element is
        /// an ITEM named SYSTEMENCLOSURE. With several, an ITEM root named SYSTEMENCLOSURE holds
        /// ELEMENT children named SYSTEMENCLOSURE 1, SYSTEMENCLOSURE 2 and so on, in the order the
        /// collection enumerates them.
        /// </summary>
        public override XmlDocument CollectInfo()
        {
            ObjectQuery _myquery = new ObjectQuery("select * from Win32_SystemEnclosure");
            ManagementObjectSearcher _mySearch = new ManagementObjectSearcher(this._OMS, _myquery);

            XmlDocument xmldoc = null;
            XmlElement xmlelmRoot = null;
            ManagementObjectCollection _nameCol = _mySearch.Get();

            if (_nameCol.Count > 0)
            {
                xmldoc = new XmlDocument();

                // More than one result needs a wrapper root, because an XmlDocument allows only a
                // single document element. Appending a second top-level element would throw.
                if (_nameCol.Count > 1)
                {
                    xmlelmRoot = xmldoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    xmldoc.AppendChild(xmlelmRoot);
                    XMLHelper.XmlSetAttribute(xmldoc, xmlelmRoot, "name", EInventoryItem_WMIClass.SYSTEMENCLOSURE.ToString());
                }

                Int32 iCounter = 1;
                String SpecificInfo = "";
                #region Collect
                foreach (ManagementObject _manObj in _nameCol)
                {
                    XmlElement xmlelmElement = null;

                    // The root is decided before the loop, so all enclosures take the same branch.
                    if (xmlelmRoot != null)
                    {
                        xmlelmElement = xmldoc.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
                        // Example: the first enclosure in a multi-result set gets " 1", which
                        // gives the name "SYSTEMENCLOSURE 1".
                        SpecificInfo = " " + iCounter.ToString();
                    }
                    else
                    {
                        xmlelmElement = xmldoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    }

                    XMLHelper.XmlSetAttribute(xmldoc, xmlelmElement, "name", EInventoryItem_WMIClass.SYSTEMENCLOSURE.ToString() + SpecificInfo);
                    if (xmlelmRoot != null) { xmlelmRoot.AppendChild(xmlelmElement); }
                    else
                    {
                        xmldoc.AppendChild(xmlelmElement);
                    }


                    #region AudibleAlarm

                    // Every property has its own try block. A NullReferenceException while writing
                    // one node skips just that node, and the enclosure keeps the others.
                    try
                    {
                        if (_manObj["AudibleAlarm"] != null)
                        {
                            // The value is written with its ToString, with no translation. The
                            // name attribute holds a plain-language label for the field.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmldoc, xmlelmElement, "AudibleAlarm", _manObj["AudibleAlarm"].ToString(), "name", "Frame is equipped with an audible alarm");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    #endregion

                    #region CableManagementStrategy

                    try
                    {
                        if (_manObj["CableManagementStrategy"] != null)
                        {
                            // This is the raw value's ToString. If WMI returns something other
                            // than a scalar here, the node holds whatever that type's ToString
                            // produces.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmldoc, xmlelmElement, "CableManagementStrategy", _manObj["CableManagementStrategy"].ToString(), "name", "How the various cables are connected and bundled for the frame");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    #endregion

                    #region HeatGeneration

                    try
                    {
                        if (_manObj["HeatGeneration"] != null)
                        {
                            // HeatGeneration is stored as returned. The BTU/hour unit appears only
                            // in the name attribute, not in the value.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmldoc, xmlelmElement, "HeatGeneration", _manObj["HeatGeneration"].ToString(), "name", "Amount of heat generated by the chassis, BTU/hour");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    #endregion

                    #region LockPresent

                    try
                    {
                        if (_manObj["LockPresent"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmldoc, xmlelmElement, "LockPresent", _manObj["LockPresent"].ToString(), "name", "Frame is protected with a lock");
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
                            // Manufacturer, Model, Name and Status use the helper without an
                            // attribute, so these nodes carry only their text.
                            XMLHelper.XmlCreateChildTextNode(xmldoc, xmlelmElement, "Manufacturer", _manObj["Manufacturer"].ToString());
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    #endregion

                    #region Model

                    try
                    {
                        if (_manObj["Model"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(xmldoc, xmlelmElement, "Model", _manObj["Model"].ToString());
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

                    #region NumberOfPowerCords

                    try
                    {
                        if (_manObj["NumberOfPowerCords"] != null)
                        {
                            // The power-cord count is written exactly as WMI reports it, with its
                            // description in the name attribute.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmldoc, xmlelmElement, "NumberOfPowerCords", _manObj["NumberOfPowerCords"].ToString(), "name", "Number of power cords which must be connected to the chassis, for all the components to operate");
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

                    #region Tag

                    try
                    {
                        if (_manObj["Tag"] != null)
                        {
                            // Tag is written as returned, labelled as the enclosure's unique
                            // identifier.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmldoc, xmlelmElement, "Tag", _manObj["Tag"].ToString(), "name", "Unique identifier of the system enclosure");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    #endregion

                    #region VisibleAlarm

                    try
                    {
                        if (_manObj["VisibleAlarm"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmldoc, xmlelmElement, "VisibleAlarm", _manObj["VisibleAlarm"].ToString(), "name", "Equipment includes a visible alarm");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    #endregion

                    // The counter is incremented after each enclosure, so numbering starts at 1.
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
