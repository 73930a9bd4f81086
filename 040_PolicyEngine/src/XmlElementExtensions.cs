/*
 * Reads typed values from the child elements, attributes and text of an XElement. A missing child
 * or attribute becomes an ArgumentException that names both the parent and the missing part.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;

namespace PolicyEngine
{
    static class XmlElementExtensions
    {
        public static T ReadElementAsEnum<T>(this XElement element, string elementName)
        {
            var enumString = element.ReadElementAsString(elementName);
            // Enum.Parse is case-sensitive here and throws ArgumentException for an unknown name.
            return (T)Enum.Parse(typeof(T), enumString);
        }

        public static T ReadValueAsEnum<T>(this XElement element)
        {
            return (T)Enum.Parse(typeof(T), element.Value);
        }

        public static Guid ReadElementAsGuid(this XElement element, string elementName)
        {
            var stringValue = element.ReadElementAsString(elementName);
            try
            {
                return new Guid(stringValue);
            }
            catch (Exception e)
            {
                // Wraps the parse failure so that the message names the bad value and where it was
                // read.
                throw new ArgumentException(string.Format("Invalid Guid '{0}' for element '{1}' on '{2}'", stringValue, elementName, element.Name), e);
            }
        }

        public static int ReadElementAsInteger(this XElement element, string elementName)
        {
            // Errors from int.Parse surface unwrapped, unlike those from the Guid and DateTime
            // readers.
            return int.Parse(element.ReadElementAsString(elementName));
        }

        public static DateTime ReadElementAsDateTime(this XElement element, string elementName)
        {
            var stringValue = element.ReadElementAsString(elementName);
            try
            {
                // A value without an offset is read as UTC; since AdjustToUniversal is not given,
                // the result is then converted to local time.
                return DateTime.Parse(stringValue, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal);
            }
            catch (Exception e)
            {
                throw new ArgumentException(string.Format("Invalid DateTime '{0}' for element '{1}' on '{2}'", stringValue, elementName, element.Name), e);
            }
        }

        public static string ReadElementAsString(this XElement element, string elementName)
        {
            var subElement = element.Element(elementName);
            if (subElement == null)
            {
                throw new ArgumentException(string.Format("'{0}' element missing element '{1}'", element.Name, elementName));
            }

            // Only the first child with this name is read, and Value joins all of its descendant
            // text.
            return subElement.Value;
        }
        
        public static IEnumerable<T> ReadElementAsList<T>(this XElement element, string elementName, string itemName, Func<XElement, T> itemConstructor)
        {
            // A missing container is replaced by an empty element, so the result is then an empty
            // sequence; items are built lazily as the result is enumerated.
            var serialisedItems = element.Element(elementName) ?? new XElement(elementName);
            return serialisedItems.Elements(itemName).Select(itemConstructor);
        }

        public static string ReadAttributeAsString(this XElement element, string elementName)
        {
            var subElement = element.Attribute(elementName);
            if (subElement == null)
            {
                throw new ArgumentException(string.Format("'{0}' element missing attribute '{1}'", element.Name, elementName));
            }

            return subElement.Value;
        }
    }
}
