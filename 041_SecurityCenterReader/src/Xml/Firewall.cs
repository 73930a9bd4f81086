/*
 * Only the integer IsFirewallEnabled is serialized; the Enabled and UpToDate flags stay in memory.
 */
using System.Xml.Serialization;

namespace SecurityCenterReader.Xml
{
    [System.Serializable]
    public class Firewall
    {
        [XmlIgnore]
        public bool Enabled { get; set; }

        [XmlIgnore]
        public bool UpToDate { get; set; }

        public int IsFirewallEnabled { get; set; }
    }
}
