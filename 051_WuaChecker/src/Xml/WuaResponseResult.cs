/*
 * Success flag of the search, written as a value attribute.
 */
using System;
using System.Xml.Serialization;

namespace WuaChecker.Xml
{
    [Serializable]
    public class WuaResponseResult
    {
        [XmlAttribute]
        public bool value { get; set; }
    }
}
