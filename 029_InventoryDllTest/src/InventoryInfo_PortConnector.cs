/*
 * Lists every Win32_PortConnector instance from WMI as XML and, separately, stores four values
 * handed in by key. CollectInfo queries the scope in the inherited _OMS, creates one element per
 * connector and writes InternalReferenceDesignator, Name, PoweredOn and Status as child nodes.
 * Each value is written as its ToString text with no code translation. SetSingleInfo alone sets
 * the fields behind IntRefDes, Name, PoweredOn and Status, and CollectInfo does not touch them.
 */
using System;
using System.Management;
using System.Xml;

namespace InventoryDllTest
{
    public class InventoryInfo_PortConnector : InventoryInfo_Base
    {
        public InventoryInfo_PortConnector()
        { }
        ~InventoryInfo_PortConnector()
        { }

        /// <summary>
        /// Holds the value stored under the INTERNALREFERENCEDESIGNATOR key and is exposed as
        /// IntRefDes.
        /// </summary>
        private string _strIntRefDes = "";
        private string _strName = "";
        private string _strPoweredOn = "";
        private string _strStatus = "";

        public string IntRefDes
        {
            get { return _strIntRefDes; }
        }

        public string Name
        {
            get { return _strName; }
        }

        public string PoweredOn
        {
            get { return _strPoweredOn; }
        }

        public string Status
        {
            get { return _strStatus; }
        }

        public override void SetSingleInfo(string s, string val)
        {
            // The key is upper-cased so callers may use any case against the
            // EInventoryItem_PORTCONNECTOR names; unknown keys are ignored and a null key throws.
            s = s.ToUpper();

            if (s == EInventoryItem_PORTCONNECTOR.INTERNALREFERENCEDESIGNATOR.ToString())
            {
                _strIntRefDes = val;
            }
            if (s == EInventoryItem_PORTCONNECTOR.NAME.ToString())
            {
                _strName = val;
            }
            if (s == EInventoryItem_PORTCONNECTOR.POWEREDON.ToString())
            {
                _strPoweredOn = val;
            }
            if (s == EInventoryItem_PORTCONNECTOR.STATUS.ToString())
            {
                _strStatus = val;
            }
        }

        // Collect Info
        public override XmlDocument CollectInfo()
        {
            ObjectQuery objQuery;

            objQuery = new ObjectQuery("select * from Win32_PortConnector");

            ManagementObjectSearcher searcher = new ManagementObjectSearcher(_OMS, objQuery);

            XmlDocument doc = null;
            XmlElement classelement = null;

            ManagementObjectCollection queryCollection = searcher.Get();

            // Returns null, not an empty document, when the query reports no connectors.
            if (queryCollection.Count > 0)
            {
                doc = new XmlDocument();

                // Because a document takes only one root, several connectors share an ITEM root
                // named PORTCONNECTOR, while a lone connector becomes the root itself.
                if (queryCollection.Count > 1)
                {
                    classelement = doc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    doc.AppendChild(classelement);
                    XMLHelper.XmlSetAttribute(doc, classelement, "name", EInventoryItem_WMIClass.PORTCONNECTOR.ToString());
                }

                int i = 1;
                string tmp = "";

                foreach (ManagementObject obj in queryCollection)
                {
                    XmlElement element;

                    // For the connector at position 4 under a wrapper, tmp becomes a space
                    // followed by 4, and the element is named PORTCONNECTOR 4.
                    if (classelement != null)
                    {
                        element = doc.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
                        tmp = " " + i.ToString();
                    }
                    else
                    {
                        element = doc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    }

                    XMLHelper.XmlSetAttribute(doc, element, "name", EInventoryItem_WMIClass.PORTCONNECTOR.ToString() + tmp);

                    if (classelement != null)
                    {
                        classelement.AppendChild(element);
                    }
                    else
                    {
                        doc.AppendChild(element);
                    }
                    // Properties go in separate tries so that a NullReferenceException on one does
                    // not stop the rest; a null value on the instance writes no node.
                    try
                    {
                        if (obj["InternalReferenceDesignator"] != null)
                        {
                            // The extra name attribute carries a readable label, here Internal
                            // name, beside the raw value.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, element,
                                                                    "InternalReferenceDesignator", obj["InternalReferenceDesignator"].ToString(), "name", "Internal name");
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
                        if (obj["PoweredOn"] != null)
                        {
                            // PoweredOn uses the same labelled form, with the label Is powered
                            // on?, and its text is whatever the value's ToString gives.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(doc, element,
                                                                    "PoweredOn", obj["PoweredOn"].ToString(), "name", "Is powered on?");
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
                    // Counts every instance, so the numbers in the names follow the enumeration
                    // order of the query results.
                    i++;
                }
            }
            return doc;
        }

    }
}
