/*
 * A supported algorithm entry, written with the elements Name, KeyLength and Mode;
 * EncryptionAlgorithm uses ModeOfOperation instead.
 */
using System.Xml.Serialization;

namespace SecurityCenterReader.Xml
{
    [System.Serializable]
    public class Encryption
    {
        [XmlElement("Name")]
        public string Name { get; set; }
        
        [XmlElement("KeyLength")]
        public string KeyLength { get; set; }
        
        [XmlElement("Mode")]
        public string Mode { get; set; }
    }
}
