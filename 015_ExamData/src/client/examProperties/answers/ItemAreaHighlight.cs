/*
 * Describes an item area that carries a second point set, highlightArea, alongside the selection
 * area, colour, text and image it takes from ItemArea, and writes it to and reads it from XML.
 * XmlSerialize writes one ItemAreaHighlight element and PopulateFromXmlSerializer reads that
 * element's attributes back, while Equals adds the highlight points to the base comparison.
 */
using System;
using System.Linq;
using Rect = System.Drawing.Rectangle;
using System.Xml;
using utils;
using System.Drawing;

namespace examdata.client.examProperties.answers
{
    public class ItemAreaHighlight : ItemArea
    {
        public const string XML_ClassTag = "ItemAreaHighlight";
        public const string XML_HighlightTag = "HighLightPoints";

        /// <summary>
        /// Highlight outline points. Null is allowed, and XmlSerialize then leaves them out of the
        /// XML.
        /// </summary>
        public PointF[] highlightArea { get; set; }

        public override bool Equals(object obj)
        {
            if (obj is ItemAreaHighlight)
            {
                ItemAreaHighlight other = (ItemAreaHighlight)obj;
                // If both arrays are null, or both are present with the same points in the same
                // order, base equality decides the result. Any other mix is unequal, including one
                // null array against one empty array.
                if ((other.highlightArea == null && highlightArea == null) ||
                    (other.highlightArea != null && highlightArea != null && other.highlightArea.SequenceEqual(highlightArea)))
                    return base.Equals(other);
            }
            return false;
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        public ItemAreaHighlight(stores.IExamMassStore p_massStore)
            : base(p_massStore)
        {
        }

        public ItemAreaHighlight(stores.IExamMassStore p_massStore, PointF[] selPTs, PointF[] highPTs, Color col, string szText, uint imgID)
            : base(p_massStore, selPTs, col, szText, imgID)
        {
            highlightArea = highPTs;
        }

        public override void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);

            // The highlight points are written first and only when present, so an area with no
            // highlight produces no highlight entry.
            if (highlightArea != null)
            {
                SerializeHelper.XMLSerializePointFArray(writer, XML_HighlightTag, highlightArea);
            }

            // Text is written only when it is non-empty, so on reading, a missing Text attribute
            // leaves Text as it was. ImageID is always written.
            if (!string.IsNullOrEmpty(Text))
                writer.WriteAttributeString(XML_TextTag, Text);
            writer.WriteAttributeString(XML_ImgTag, ImageID.ToString());

            if (selectArea != null)
            {
                SerializeHelper.XMLSerializePointFArray(writer, XML_SelectAreaTag, selectArea);
            }

            SerializeHelper.XMLSerializeColorAsAttrib(DrawColor, XML_DrawColor, writer);

            writer.WriteEndElement();
        }

        public override void PopulateFromXmlSerializer(XmlReader reader)
        {
            // Does nothing unless the reader is positioned on an ItemAreaHighlight element.
            // Attributes with any other name are skipped.
            if (reader.Name == ItemAreaHighlight.XML_ClassTag)
            {
                if (reader.HasAttributes)
                {
                    while (reader.MoveToNextAttribute())
                    {
                        switch (reader.Name)
                        {
                            case ItemAreaHighlight.XML_TextTag: Text = Convert.ToString(reader.Value); break;
                            case ItemAreaHighlight.XML_ImgTag: ImageID = uint.Parse(reader.Value); break;
                            case ItemAreaHighlight.XML_SelectAreaTag:
                                selectArea = SerializeHelper.XMLDeserializePointArray(reader.Value); break;
                            case ItemAreaHighlight.XML_DrawColor: DrawColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value); break;
                            case ItemAreaHighlight.XML_HighlightTag: highlightArea = SerializeHelper.XMLDeserializePointArray(reader.Value); break;
                        }
                    }
                }
                // Returns from the last attribute to the element itself so that the caller's next
                // Read continues from the element rather than from an attribute.
                reader.MoveToElement();
            }
        }
    }
}
