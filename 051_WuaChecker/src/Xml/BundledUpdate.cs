/*
 * XML form of one update inside a bundle, both values written as attributes.
 */
using System;
using System.Xml.Serialization;

namespace WuaChecker.Xml
{
    [Serializable]
    public class BundledUpdate
    {
        [XmlAttribute]
        public string UpdateID { get; set; }

        [XmlAttribute]
        public int RevisionNumber { get; set; }
    }
}
