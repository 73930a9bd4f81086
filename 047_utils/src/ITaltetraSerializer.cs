/*
 * Contract for objects that write themselves to, and refill themselves from, XML.
 */
using System.Xml.Serialization;


using System.Xml;

namespace utils
{
    public interface ITaltetraSerializer
    {
        void XmlSerialize(XmlWriter writer);
        void PopulateFromXmlSerializer(XmlReader reader);
    }
}
