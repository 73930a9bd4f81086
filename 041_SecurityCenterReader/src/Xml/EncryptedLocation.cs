/*
 * One encrypted volume: the drive letter is written as Name and the protection status as
 * EncryptionState.
 */
using System.Xml.Serialization;

namespace SecurityCenterReader.Xml
{
    [System.Serializable]
    public class EncryptedLocation
    {
        /// <summary>
        /// XmlIgnore takes precedence over the element attribute, so DeviceID and
        /// PersistentVolumeID are never written.
        /// </summary>
        [XmlElementAttribute("DeviceID")]
        [XmlIgnore]
        public string DeviceID { get; set; }

        [XmlIgnore]
        [XmlElementAttribute("PersistentVolumeID")]
        public string PersistentVolumeID { get; set; }

        [XmlElementAttribute("Name")]
        public string DriveLetter { get; set; }

        [XmlElement("EncryptionAlgorithm")]
        public EncryptionAlgorithm EncryptionAlgorithm { get; set; }

        [XmlElementAttribute("EncryptionState")]
        public string ProtectionStatus { get; set; }
    }
}
