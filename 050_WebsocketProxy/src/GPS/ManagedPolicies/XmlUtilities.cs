/*
 * Renders an XDocument to a string by saving it through an XmlWriter into memory and reading the
 * bytes back with the same encoding, so the declaration names that encoding.
 */
using System.IO;
using System.Xml;
using System.Xml.Linq;

namespace WebsocketProxy.GPS.ManagedPolicies
{
    public static class XmlUtilities
    {
        public static string ToXmlString(System.Text.Encoding encoding, XDocument document, bool indent = false, string indentChars = "")
        {
            XmlWriterSettings? settings = new()
            {
                Encoding = encoding,
                ConformanceLevel = ConformanceLevel.Document,
                Indent = indent,
                IndentChars = indentChars,
            };

            using MemoryStream memoryStream = new();
            using XmlWriter xmlWriter = XmlWriter.Create(memoryStream, settings!);
            document.Save(xmlWriter);
            // Flushing pushes the writer's buffered output into the stream before it is rewound
            // and read.
            xmlWriter.Flush();
            _ = memoryStream.Seek(0, SeekOrigin.Begin);
            // By default, StreamReader detects and consumes a byte order mark, so any BOM the
            // encoding wrote does not appear in the returned string.
            var reader = new StreamReader(memoryStream, encoding);
            return reader.ReadToEnd();
        }
    }
}
