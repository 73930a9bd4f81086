/*
 * Holds the single integer IsCertCompliant.
 */
using System.Xml.Serialization;

namespace SecurityCenterReader.Xml
{
    [System.Serializable]
    public class WebBrowser
    {
        [XmlElement("IsCertCompliant")]
        public int IsCertCompliant { get; set; }
    }
}
