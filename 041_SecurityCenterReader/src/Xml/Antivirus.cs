/*
 * Antivirus status of a product, written to XML under element names that start with Get, including
 * the threat log.
 */
using System;
using System.Xml.Serialization;
namespace SecurityCenterReader.Xml
{
    [Serializable]
    public class Antivirus
    {
        /// <summary>
        /// XmlIgnore keeps Enabled and UpToDate out of the serialized XML.
        /// </summary>
        [XmlIgnore]
        public bool Enabled { get; set; }

        [XmlIgnore]
        public bool UpToDate { get; set; }

        /// <summary>
        /// Written under its own name as 1 or 0, as set by the Defender reader.
        /// </summary>
        public int CheckRTP { get; set; }

        [XmlElement("GetDataFileTime")]
        public String DataFileTime { get; set; }
        
        [XmlElement("GetDataFileVersion")]
        public String DataFileVersion { get; set; }

        [XmlElement("GetEngineVersion")]
        public String EngineVersion { get; set; }

        [XmlElement("GetLastFullSystemScanTime")]
        public String LastFullSystemScanTime { get; set; }

        /// <summary>
        /// The threat log is serialized as the GetThreatLogEx element.
        /// </summary>
        [XmlElement("GetThreatLogEx")]
        public ThreadLog ThreadLog { get; set; }
        
        [XmlElement("GetDataFileSignatures")]
        public String SignaturesCount { get; set; }
    }
}
