/*
 * One threat entry; the ThreadType property is written under the element name ThreatType.
 */
using System.Xml.Serialization;

namespace SecurityCenterReader.Xml
{
    [System.Serializable]
    public class Threat
    {
        [XmlElement("ThreatType")]
        public int ThreadType { get; set; }

        [XmlElement("ThreatIdentifiedTime")]
        public string ThreatIdentifiedTime { get; set; }

        [XmlElement("ActionTaken")]
        public int ActionTaken { get; set; }
    }
}
