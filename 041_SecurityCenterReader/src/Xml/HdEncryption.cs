/*
 * Disk encryption section whose element names, GetEncryptedLocations and
 * GetSupportedEncryptionAlgorithms, differ from the property names, so renaming a property leaves
 * the XML unchanged.
 */
using System;
using System.Xml.Serialization;

namespace SecurityCenterReader.Xml
{
    [Serializable]
    public class HdEncryption
    {
        [XmlElement("DiskEncryptionProductType")]
        public DiskEncryptionProductType DiskEncryptionProductTypes { get; set; }

        [XmlElement("GetEncryptedLocations")]
        public EncryptedLocationList EncrypedLocations { get; set; }

        [XmlElement("GetSupportedEncryptionAlgorithms")]
        public SupportedEncryptionAlgoritmsList SupportedEncryptionAlgorithmsList { get; set; }
    }
}
