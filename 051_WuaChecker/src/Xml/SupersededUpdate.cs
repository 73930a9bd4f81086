/*
 * XML form of one superseded update ID, stored as an attribute.
 */
using System;
using System.Xml.Serialization;

namespace WuaChecker.Xml
{
    [Serializable]
    public class SupersededUpdate
    {
        [XmlAttribute]
        public string UpdateID { get; set; }
    }
}
