/*
 * Locations are written as repeated Location elements directly inside this element.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace SecurityCenterReader.Xml
{
    [System.Serializable]
    public class EncryptedLocationList
    {
        [XmlElementAttribute("Location")]
        public List<EncryptedLocation> Locations { get; set; }
    }
}
