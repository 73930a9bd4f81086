/*
 * Extension helpers that read typed values out of the direct children and attributes of an
 * XElement. Each reader goes through ReadElementAsString, which throws ArgumentException naming
 * the parent and the missing child, so every element it reads is required. Guid and DateTime parse
 * failures are rewrapped as ArgumentException with context. Integer and enum failures propagate
 * unchanged. List reading is the one exception: a missing list element is treated as empty.
 */
using System;
using System.Linq;
using System.Xml.Linq;

namespace WebsocketProxy.GPS.ManagedPolicies
{
    internal static class XmlElementExtensions
    {
        public static T ReadElementAsEnum<T>(this XElement element, string elementName)
        {
            var enumAsString = element.ReadElementAsString(elementName);

            // Enum.Parse is case-sensitive here, and unknown names throw ArgumentException.
            return (T)Enum.Parse(typeof(T), enumAsString);
        }

        /// <summary>
        /// This reads the element's own text rather than that of a named child.
        /// </summary>
        public static T ReadValueAsEnum<T>(this XElement element)
        {
            return (T)Enum.Parse(typeof(T), element.Value);
        }

        public static Guid ReadElementAsGuid(this XElement element, string elementName)
        {
            var guidText = element.ReadElementAsString(elementName);

            try
            {
                return new Guid(guidText);
            }
            catch (Exception e)
            {
                // The original parse exception is kept as the inner exception.
                throw new ArgumentException(
                    string.Format("Invalid Guid '{0}' for element '{1}' on '{2}'", guidText, elementName,
                                  element.Name), e);
            }
        }

        public static int ReadElementAsInteger(this XElement element, string elementName)
        {
            var intAsText = element.ReadElementAsString(elementName);

            // int.Parse uses the current culture, and its FormatException or OverflowException is
            // not wrapped.
            return int.Parse(intAsText);
        }

        public static DateTime ReadElementAsDateTime(this XElement element, string elementName)
        {
            var dateTimeText = element.ReadElementAsString(elementName);

            try
            {
                // AssumeUniversal treats text without a zone as UTC, and without AdjustToUniversal
                // the result is returned converted to local time.
                return DateTime.Parse(dateTimeText, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AssumeUniversal);
            }
            catch (Exception e)
            {
                throw new ArgumentException(
                    string.Format("Invalid DateTime '{0}' for element '{1}' on '{2}'", dateTimeText, elementName,
                                  element.Name), e);
            }
        }

        public static string ReadElementAsString(this XElement element, string elementName)
        {
            // Element finds only the first direct child with this name, not deeper descendants.
            var valueElement = element.Element(elementName);

            if (valueElement == null)
            {
                throw new ArgumentException(string.Format("'{0}' element missing element '{1}'", element.Name,
                                                          elementName));
            }

            // Value concatenates all descendant text, so an empty element yields an empty string
            // rather than an exception.
            return valueElement.Value;
        }

        public static IEnumerable<T> ReadElementAsList<T>(this XElement element, string elementName, string itemName,
                                                          Func<XElement, T> itemConstructor)
        {
            XElement rootElement = element.Element(elementName) ?? new XElement(elementName);

            // The query is lazy, so itemConstructor runs each time the result is enumerated.
            return
                from c in rootElement.Elements(itemName)
                select itemConstructor(c);
        }

        public static string ReadAttributeAsString(this XElement element, string elementName)
        {
            var attribute = element.Attribute(elementName);

            if (attribute == null)
            {
                throw new ArgumentException(string.Format("'{0}' element missing attribute '{1}'", element.Name,
                                                          elementName));
            }

            return attribute.Value;
        }
    }
}
