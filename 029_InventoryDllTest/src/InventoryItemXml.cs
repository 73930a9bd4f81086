using System;
using System.Management;
using System.Xml;

namespace InventoryDllTest
{
    /// <summary>
    /// Builds the inventory XML of one WMI class the way every InventoryInfo_ class lays it out:
    /// one ITEM for a single instance, else an ITEM holding one ELEMENT per instance ("NAME 1", "NAME 2", ...).
    /// </summary>
    internal static class InventoryItemXml
    {
        internal static XmlDocument Build(ManagementObjectCollection oc, EInventoryItem_WMIClass cls, Action<XmlDocument, XmlElement, ManagementBaseObject> fill)
        {
            if (oc.Count == 0)
                return null;
            XmlDocument doc = new XmlDocument();
            XmlElement parentNode = null;
            if (oc.Count > 1)
            {
                parentNode = doc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                doc.AppendChild(parentNode);
                XMLHelper.XmlSetAttribute(doc, parentNode, "name", cls.ToString());
            }
            int i = 1;
            foreach (ManagementBaseObject mo in oc)
            {
                XmlElement thisNode = doc.CreateElement(parentNode != null ? EInventoryItem_Main.ELEMENT.ToString() : EInventoryItem_Main.ITEM.ToString());
                XMLHelper.XmlSetAttribute(doc, thisNode, "name", cls.ToString() + (parentNode != null ? " " + i : ""));
                if (parentNode != null)
                    parentNode.AppendChild(thisNode);
                else
                    doc.AppendChild(thisNode);
                fill(doc, thisNode, mo);
                i++;
            }
            return doc;
        }

        /// <summary>Adds a text child for a property that holds a value</summary>
        internal static void AddText(XmlDocument doc, XmlElement parent, string nodeName, object value)
        {
            if (value != null)
                XMLHelper.XmlCreateChildTextNode(doc, parent, nodeName, value.ToString());
        }
    }
}
