/*
 * Antispyware status of a product, written to XML under element names that start with Get.
 */
using System;
using System.Xml.Serialization;
namespace SecurityCenterReader.Xml
{
    [Serializable]
    public class Antispyware
    {
        /// <summary>
        /// Enabled and UpToDate are used only in memory; XmlIgnore keeps them out of the XML.
        /// </summary>
        [XmlIgnore]
        public bool Enabled { get; set; }

        [XmlIgnore]
        public bool UpToDate { get; set; }
        
        /// <summary>
        /// It has no attribute, so it is written under its own property name as an integer.
        /// </summary>
        public int IsAntispyFileSystemProtectionStatusEnforced { get; set; }

        [XmlElement("GetDataFileTime")]
        public String DataFileTime { get; set; }
        
        [XmlElement("GetDataFileVersion")]
        public String DataFileVersion { get; set; }

        [XmlElement("GetEngineVersion")]
        public String EngineVersion { get; set; }
        
        [XmlElement("GetLastFullSystemScanTime")]
        public String LastFullSystemScanTime { get; set; }
        
        [XmlElement("GetDataFileSignatures")]
        public String SignaturesCount { get; set; }
    }
}
