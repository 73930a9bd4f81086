/*
 * Holds threats, each written as a repeated Threat element.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace SecurityCenterReader.Xml
{
    [System.Serializable]
    public class ThreadLog
    {
        [XmlElement("Threat")]
        public List<Threat> Threat { get; set; }
    }
}
