/*
 * Turns any object into a single-line XML string using an XmlSerializer built for the object's
 * runtime type. The group member lists in ManageController are serialized this way before being
 * put into console command strings.
 */
using System.IO;
using System.Xml;
using System.Xml.Serialization;

namespace Server.Controllers
{
    public class MessageSerializer
    {
        public static string XmlSerialize(object obj)
        {
            var s = new XmlSerializer(obj.GetType());
            var xmlWriterSettings = new XmlWriterSettings
            {
                Indent = false,
                NewLineHandling = NewLineHandling.None
            };

            using (var textWriter = new StringWriter())
            {
                using (XmlWriter w = XmlWriter.Create(textWriter, xmlWriterSettings))
                {
                    s.Serialize(w, obj);
                    return textWriter.ToString();
                }
            }
        }
    }
}
