/*
 * Collects every Win32_PortableBattery instance through WMI into an XmlDocument and, separately,
 * keeps fifteen string values that callers set by key. CollectInfo queries the scope in the
 * inherited _OMS, creates one element per battery and writes up to fourteen properties as child
 * nodes. Availability is translated through WMICodeTranslator, every other value is its ToString
 * text, and most nodes get a name attribute with a readable label. SetSingleInfo is the only code
 * that writes the fields behind the read-only properties, so those properties report values set by
 * key, not values queried.
 */
using System;
using System.Management;
using System.Xml;

namespace InventoryDllTest
{
    public class InventoryInfo_PortableBattery : InventoryInfo_Base
    {
        public InventoryInfo_PortableBattery()
        { }
        ~InventoryInfo_PortableBattery()
        { }

        /// <summary>
        /// All fifteen fields stay empty until SetSingleInfo stores a value. Each key equals its
        /// property name upper-cased, except STATUS, which feeds BatteryStatus.
        /// </summary>
        private string _strAvailability = "";
        private string _strBatStat = "";
        private string _strChemistry = "";
        private string _strDesignCap = "";
        private string _strDesignVolt = "";
        private string _strDevID = "";
        private string _strMan = "";
        private string _strName = "";
        private string _strEstCharge = "";
        private string _strEstRunTime = "";
        private string _strLife = "";
        private string _strFullChargeCap = "";
        private string _strMaxRechargeTime = "";
        private string _strTimeOnBattery = "";
        private string _strTimeToFullCharge = "";

        public string Availability
        {
            get { return _strAvailability; }
        }

        public string BatteryStatus
        {
            get { return _strBatStat; }
        }

        public string Chemistry
        {
            get { return _strChemistry; }
        }

        public string DesignCapacity
        {
            get { return _strDesignCap; }
        }

        public string DesignVoltage
        {
            get { return _strDesignVolt; }
        }

        public string DeviceID
        {
            get { return _strDevID; }
        }

        public string Manufacturer
        {
            get { return _strMan; }
        }

        public string Name
        {
            get { return _strName; }
        }

        public string EstimatedChargeRemaining
        {
            get { return _strEstCharge; }
        }

        public string EstimatedRunTime
        {
            get { return _strEstRunTime; }
        }

        public string ExpectedLife
        {
            get { return _strLife; }
        }

        public string FullChargeCapacity
        {
            get { return _strFullChargeCap; }
        }

        public string MaxRechargeTime
        {
            get { return _strMaxRechargeTime; }
        }

        public string TimeOnBattery
        {
            get { return _strTimeOnBattery; }
        }

        public string TimeToFullCharge
        {
            get { return _strTimeToFullCharge; }
        }

        public override void SetSingleInfo(string s, string val)
        {
            // Upper-casing makes the key match regardless of case against the
            // EInventoryItem_PORTABLEBATTERY member names. No if is chained with else, so each one
            // is tested on every call, and a key that matches nothing leaves all fields unchanged.
            s = s.ToUpper();

            if (s == EInventoryItem_PORTABLEBATTERY.AVAILABILITY.ToString())
            {
                _strAvailability = val;
            }
            // The STATUS key lands in _strBatStat, so a caller who wants BatteryStatus set must
            // pass Status.
            if (s == EInventoryItem_PORTABLEBATTERY.STATUS.ToString())
            {
                _strBatStat = val;
            }
            if (s == EInventoryItem_PORTABLEBATTERY.CHEMISTRY.ToString())
            {
                _strChemistry = val;
            }
            if (s == EInventoryItem_PORTABLEBATTERY.DESIGNCAPACITY.ToString())
            {
                _strDesignCap = val;
            }
            if (s == EInventoryItem_PORTABLEBATTERY.DESIGNVOLTAGE.ToString())
            {
                _strDesignVolt = val;
            }
            if (s == EInventoryItem_PORTABLEBATTERY.DEVICEID.ToString())
            {
                _strDevID = val;
            }
            if (s == EInventoryItem_PORTABLEBATTERY.MANUFACTURER.ToString())
            {
                _strMan = val;
            }
            if (s == EInventoryItem_PORTABLEBATTERY.NAME.ToString())
            {
                _strName = val;
            }
            if (s == EInventoryItem_PORTABLEBATTERY.ESTIMATEDCHARGEREMAINING.ToString())
            {
                _strEstCharge = val;
            }
            if (s == EInventoryItem_PORTABLEBATTERY.ESTIMATEDRUNTIME.ToString())
            {
                _strEstRunTime = val;
            }
            if (s == EInventoryItem_PORTABLEBATTERY.EXPECTEDLIFE.ToString())
            {
                _strLife = val;
            }
            if (s == EInventoryItem_PORTABLEBATTERY.FULLCHARGECAPACITY.ToString())
            {
                _strFullChargeCap = val;
            }
            if (s == EInventoryItem_PORTABLEBATTERY.MAXRECHARGETIME.ToString())
            {
                _strMaxRechargeTime = val;
            }
            if (s == EInventoryItem_PORTABLEBATTERY.TIMEONBATTERY.ToString())
            {
                _strTimeOnBattery = val;
            }
            if (s == EInventoryItem_PORTABLEBATTERY.TIMETOFULLCHARGE.ToString())
            {
                _strTimeToFullCharge = val;
            }
        }

        // Collect Info
        public override XmlDocument CollectInfo()
        {
            ObjectQuery objQuery;

            // Selecting * returns all properties; only the fourteen named below are copied into
            // the XML.
            objQuery = new ObjectQuery("select * from Win32_PortableBattery");

            // The searcher runs against the scope held in _OMS from the base class, so the machine
            // and namespace queried are whatever that scope names.
            ManagementObjectSearcher searcher = new ManagementObjectSearcher(_OMS, objQuery);

            XmlDocument doc = null;
            XmlElement classelement = null;

            ManagementObjectCollection queryCollection = searcher.Get();

            // If the query reports no portable battery, the method returns null, so callers must
            // test for null before using the document.
            if (queryCollection.Count > 0)
            {
                doc = new XmlDocument();

                // XmlDocument accepts a single root element, so more than one battery is grouped
                // under an ITEM root named PORTABLEBATTERY.
                if (queryCollection.Count > 1)
                {
                    classelement = doc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    doc.AppendChild(classelement);
                    XMLHelper.XmlSetAttribute(doc, classelement, "name", EInventoryItem_WMIClass.PORTABLEBATTERY.ToString());
                }

                // Two batteries give a root ITEM named PORTABLEBATTERY holding ELEMENT nodes named
                // PORTABLEBATTERY 1 and PORTABLEBATTERY 2; one battery gives a single root ITEM
                // named PORTABLEBATTERY with no number.
                int i = 1;
                string tmp = "";

                foreach (ManagementObject obj in queryCollection)
                {
                    // The element is an ITEM when it is the document root and an ELEMENT when it
                    // sits under the wrapper.
                    XmlElement element;

                    if (classelement != null)
                    {
                        element = doc.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
                        tmp = " " + i.ToString();
                    }
                    else
                    {
                        element = doc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    }

                    XMLHelper.XmlSetAttribute(doc, element, "name", EInventoryItem_WMIClass.PORTABLEBATTERY.ToString() + tmp);

                    // Each battery element is attached before its children are added, so a battery
                    // with every property null still appears as an empty element.
                    if (classelement != null)
                    {
                        classelement.AppendChild(element);
                    }
                    else
                    {
                        doc.AppendChild(element);
                    }
                    // Every property is read inside its own try. A NullReferenceException from one
                    // is dropped and the next property is still tried, while a property whose
                    // value is null is skipped with no node at all.
                    try
                    {
                        if (obj["Availability"] != null)
                        {
                            // The cast is an unboxing, so it succeeds only for a boxed UInt16. The
                            // code then becomes text through TranslateAvailability, the only
                            // property here that is translated.
                            UInt16 uVal = (UInt16)obj["Availability"];
                            XMLHelper.XmlCreateChildTextNode(doc, element,
                                                             "Availability", WMICodeTranslator.TranslateAvailability(uVal));
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        // BatteryStatus is written as the raw value's ToString text, not
                        // translated like Availability, with the label Status of battery in its
                        // name attribute.
                        if (obj["BatteryStatus"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, element,
                                                                    "BatteryStatus", obj["BatteryStatus"].ToString(), "name", "Status of battery");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        // Chemistry is a plain text node with no label attribute, like
                        // Availability and Name.
                        if (obj["Chemistry"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(doc, element,
                                                             "Chemistry", obj["Chemistry"].ToString());
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        // Capacity and voltage are written exactly as WMI reports them; no unit
                        // conversion or scaling happens here.
                        if (obj["DesignCapacity"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, element,
                                                                    "DesignCapacity", obj["DesignCapacity"].ToString(), "name", "Design capacity");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (obj["DesignVoltage"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, element,
                                                                    "DesignVoltage", obj["DesignVoltage"].ToString(), "name", "Design voltage");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (obj["DeviceID"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, element,
                                                                    "DeviceID", obj["DeviceID"].ToString(), "name", "Device ID");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        // From here on the timing and charge values are copied verbatim. The label
                        // passed with each is a fixed string independent of the value, so editing
                        // a label never changes the data.
                        if (obj["EstimatedChargeRemaining"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, element,
                                                                    "EstimatedChargeRemaining", obj["EstimatedChargeRemaining"].ToString(), "name", "Estimated time until battery is fully recharged");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (obj["EstimatedRunTime"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, element,
                                                                    "EstimatedRunTime", obj["EstimatedRunTime"].ToString(), "name", "Estimate in minutes of the time to battery charge depletion");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (obj["ExpectedLife"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, element,
                                                                    "ExpectedLife", obj["ExpectedLife"].ToString(), "name", "Battery's expected lifetime");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (obj["FullChargeCapacity"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, element,
                                                                    "FullChargeCapacity", obj["FullChargeCapacity"].ToString(), "name", "Full charge capacity");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (obj["MaxRechargeTime"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, element,
                                                                    "MaxRechargeTime", obj["MaxRechargeTime"].ToString(), "name", "Maximum time, in minutes, to fully charge the battery");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        // Name is written after MaxRechargeTime, not first, so code that reads
                        // children by position must follow this order.
                        if (obj["Name"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(doc, element,
                                                             "Name", obj["Name"].ToString());
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        if (obj["TimeOnBattery"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, element,
                                                                    "TimeOnBattery", obj["TimeOnBattery"].ToString(), "name", "Elapsed time in seconds since UPS last switched to battery power");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    try
                    {
                        // TimeToFullCharge is the last child written for each battery.
                        if (obj["TimeToFullCharge"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, element,
                                                                    "TimeToFullCharge", obj["TimeToFullCharge"].ToString(), "name", "Remaining time to charge the battery fully");
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    // i advances once per battery, so numbering follows the order in which the
                    // query results are enumerated.
                    i++;
                }
            }
            // The returned document is either null or has exactly one root: the wrapper when
            // several batteries exist, otherwise the lone battery's element.
            return doc;
        }

    }
}
