using System;
using System.IO;
using System.Xml.Serialization;

namespace TaltetraCommon
{
    /// <summary>
    /// Turns objects into XML text and back with XmlSerializer; the text travels over the named
    /// pipes and sockets between the programs.
    /// </summary>
    public static class clsXMLSerialise
    {
        public static string Serialise(object obj, XmlAttributeOverrides overrides)
        {
            XmlSerializer serializer = overrides == null
                ? new XmlSerializer(obj.GetType())
                : new XmlSerializer(obj.GetType(), overrides);

            using (StringWriter writer = new StringWriter())
            {
                serializer.Serialize(writer, obj);
                return writer.ToString();
            }
        }

        public static T DeSerialise<T>(string xml)
        {
            return (T)DeSerialise(xml, typeof(T));
        }

        public static object DeSerialise(string xml, Type type)
        {
            using (StringReader reader = new StringReader(xml))
            {
                return new XmlSerializer(type).Deserialize(reader);
            }
        }
    }
}
