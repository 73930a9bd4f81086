/*
 * Algorithms are written as repeated Algorithm elements of type Encryption with no wrapper.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace SecurityCenterReader.Xml
{
    [System.Serializable]
    public class SupportedEncryptionAlgoritmsList
    {
        [XmlElement("Algorithm")]
        public List<Encryption> Algorithms { get; set; }
    }
}
