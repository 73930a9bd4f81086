/*
 * Renders an XDocument as a string by writing it to memory with the given encoding and decoding
 * the bytes back.
 */
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Linq;

namespace PolicyEngine
{
    public static class XmlUtilities
    {
        public static string ToXmlString(Encoding encoding, XDocument document, bool indent = false, string indentChars = "")
        {
            var settings = new XmlWriterSettings { Encoding = encoding, ConformanceLevel = ConformanceLevel.Document, Indent = indent, IndentChars = indentChars };
            using (var memoryStream = new MemoryStream())
            using (var writer = XmlWriter.Create(memoryStream, settings))
            {
                document.Save(writer);
                writer.Flush();
                // The writer is flushed and the stream rewound before reading; otherwise the
                // reader would start at the end and return nothing.
                memoryStream.Seek(0, SeekOrigin.Begin);
                return new StreamReader(memoryStream, encoding).ReadToEnd();
            }
        }
    }
}
