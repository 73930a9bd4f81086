/*
 * Queries WMI for every Win32_ParallelPort instance and renders the results as an XmlDocument, and
 * separately holds four string values that callers push in by key. CollectInfo runs the query
 * against the scope in the inherited _OMS, builds one element per port and adds Availability,
 * DeviceID, Name and Status as child nodes through XMLHelper. SetSingleInfo fills the fields
 * behind the read-only properties. CollectInfo neither reads nor writes those fields, so the
 * properties show only what was set by key.
 */
using System;
using System.Management;
using System.Xml;

namespace InventoryDllTest
{
    public class InventoryInfo_ParallelPort : InventoryInfo_Base
    {
        public InventoryInfo_ParallelPort()
        { }
        ~InventoryInfo_ParallelPort()
        { }

        /// <summary>
        /// Backing fields start empty and change only through SetSingleInfo.
        /// </summary>
        private string _strAvailability = "";
        private string _strDevID = "";
        private string _strName = "";
        private string _strStatus = "";

        public string Availability
        {
            get { return _strAvailability; }
        }

        public string DeviceID
        {
            get { return _strDevID; }
        }

        public string Name
        {
            get { return _strName; }
        }

        public string Status
        {
            get { return _strStatus; }
        }

        public override void SetSingleInfo(string s, string val)
        {
            // Upper-casing lets a key in any case match the enum member names such as
            // AVAILABILITY; a key that matches none is ignored, and a null key throws here.
            s = s.ToUpper();

            if (s == EInventoryItem_PARALLELPORT.AVAILABILITY.ToString())
            {
                _strAvailability = val;
            }
            if (s == EInventoryItem_PARALLELPORT.DEVICEID.ToString())
            {
                _strDevID = val;
            }
            if (s == EInventoryItem_PARALLELPORT.NAME.ToString())
            {
                _strName = val;
            }
            if (s == EInventoryItem_PARALLELPORT.STATUS.ToString())
            {
                _strStatus = val;
            }
        }

        // Collect Info
        public override XmlDocument CollectInfo()
        {
            ObjectQuery objQuery;

            // Selecting * fetches every property of each instance, though only four are read
            // below.
            objQuery = new ObjectQuery("select * from Win32_ParallelPort");

            ManagementObjectSearcher searcher = new ManagementObjectSearcher(_OMS, objQuery);

            XmlDocument doc = null;
            XmlElement classelement = null;

            ManagementObjectCollection queryCollection = searcher.Get();

            // With no instances the method returns null rather than an empty document.
            if (queryCollection.Count > 0)
            {
                doc = new XmlDocument();

                // An XmlDocument allows one root element, so two or more ports need a wrapper ITEM
                // element named PARALLELPORT as the root; a single port's element is the root
                // itself.
                if (queryCollection.Count > 1)
                {
                    classelement = doc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    doc.AppendChild(classelement);
                    XMLHelper.XmlSetAttribute(doc, classelement, "name", EInventoryItem_WMIClass.PARALLELPORT.ToString());
                }

                // i numbers ports from 1 and tmp stays empty for a single port, so one port is
                // named PARALLELPORT while three become PARALLELPORT 1, PARALLELPORT 2 and
                // PARALLELPORT 3.
                int i = 1;
                string tmp = "";

                foreach (ManagementObject obj in queryCollection)
                {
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

                    XMLHelper.XmlSetAttribute(doc, element, "name", EInventoryItem_WMIClass.PARALLELPORT.ToString() + tmp);

                    if (classelement != null)
                    {
                        classelement.AppendChild(element);
                    }
                    else
                    {
                        doc.AppendChild(element);
                    }
                    // Each property has its own try, so a NullReferenceException while writing one
                    // still lets the later ones be written; a property whose value is null gets no
                    // node.
                    try
                    {
                        if (obj["Availability"] != null)
                        {
                            // The unboxing needs a boxed UInt16; the code is turned into text by
                            // WMICodeTranslator.TranslateAvailability before it is written.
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
                        if (obj["Status"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(doc, element,
                                                             "Status", obj["Status"].ToString());
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                    i++;
                }
            }
            return doc;
        }

    }
}
