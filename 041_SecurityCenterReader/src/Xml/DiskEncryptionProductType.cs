/*
 * Type strings are written as repeated Type elements with no wrapping list element.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace SecurityCenterReader.Xml
{
    [System.Serializable]
    public class DiskEncryptionProductType
    {
        [XmlElementAttribute("Type")]
        public List<string> Type { get; set; }
    }
}
