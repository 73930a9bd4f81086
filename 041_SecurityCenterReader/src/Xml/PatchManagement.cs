/*
 * Holds the last patch scan time as a plain string.
 */
using System.Xml.Serialization;

namespace SecurityCenterReader.Xml
{
    [System.Serializable]
    public class PatchManagement
    {
        [XmlElement("LastScanTime")]
        public string LastScanTime { get; set; }
    }
}
