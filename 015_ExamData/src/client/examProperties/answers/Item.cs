/*
 * Defines answer items that carry an optional text and an optional image ID into the mass store's
 * file store, where UInt32.MaxValue means no image. ItemLocation adds a position and size, and
 * ItemArea adds a polygon region and a draw color for hotspot questions. Each class writes itself
 * as one XML element of attributes and reads back only when the reader is on its own element name.
 * Equals compares content rather than references. Clone copies the fields, including the image ID,
 * without copying the attachment that ID names.
 */
using System;
using System.Linq;
using stores;
using utils;
using System.Xml;
using System.Drawing;

namespace examdata.client.examProperties.answers
{
    /// <summary> Basic item, will only hold an Image or Text</summary>
    public class Item : ITaltetraSerializer
    {
        /// <summary>
        /// Flag values for image and text items; they can be combined, e.g. 0x3 for both.
        /// </summary>
        [Flags]
        public enum ItemType : uint
        {
            IMAGEITEM = 0x00000001,
            TEXTITEM = 0x00000002
        }

        /// <summary>
        /// Store used to look up the image attachment by ImageID.
        /// </summary>
        private IExamMassStore massStore;
        private string _text;
        /// <summary>
        /// UInt32.MaxValue marks an item with no image.
        /// </summary>
        private uint _imgID = UInt32.MaxValue;

        public const string XML_ClassTag = "Item";
        public const string XML_TypeTag = "ItemType";
        public const string XML_TextTag = "ItemTEXT";
        public const string XML_ImgTag = "ItemIMG";

        /// <summary> This is only for the serialiser</summary>
        internal Item(IExamMassStore p_massStore)
        {
            this.massStore = p_massStore;
        }

        public IExamMassStore MassStore
        {
            get 
            {
                return this.massStore;
            }
        }

        #region "Testing Constructors"
        /// <summary>
        /// A null or empty text leaves Text null, so isNull and serialization treat it as no text.
        /// The image ID is stored as given.
        /// </summary>
        public Item(IExamMassStore p_massStore, String szText, uint imgID)
        {
            this.massStore = p_massStore;

            if (!String.IsNullOrEmpty(szText))
            {
                Text = szText;
                Log.LogMessage("exam.item", LogLevel.INFO, "Create Item Use text{0}", szText);
            }
            Log.LogMessage("exam.item", LogLevel.INFO, "Create Item Use image ID {0}", imgID);
            ImageID = imgID;
        }
        #endregion

        public Item(IExamMassStore p_massStore, string szText)
            : this(p_massStore, szText, UInt32.MaxValue) {}
        public Item(IExamMassStore p_massStore, uint iImageID)
            : this(p_massStore, null, iImageID) {}

        public uint ImageID
        {
            get{ return this._imgID; }
            set{ this._imgID = value; }
        }

        /// <summary>
        /// Copies both text and image ID from the other item, so a null text there clears this one.
        /// </summary>
        public void setItem(Item item)
        {
            this.ImageID = item.ImageID;
            this.Text = item.Text;
        }

        public void setItemToNull()
        {
            this.ImageID = UInt32.MaxValue;
            this.Text = null;
        }

        /// <summary>
        /// True only when there is neither an image nor text; a Text of empty string counts as not
        /// null.
        /// </summary>
        public bool isNull()
        {
            if (this.ImageID == UInt32.MaxValue && this.Text == null)
                return true;

            return false;
        }
        /// <summary>
        /// Unlike setItem(Item), a null or empty text keeps the current text, so this overload
        /// cannot clear Text.
        /// </summary>
        public void setItem(uint iImgID, string szText)
        {
            this.ImageID = iImgID;
            Log.LogMessage("exam.item", LogLevel.INFO, "Set Item Image = {0}", this.ImageID);
            if (!String.IsNullOrEmpty(szText))
            {
                this.Text = szText;
                Log.LogMessage("exam.item", LogLevel.INFO, "Set Item Text= {0}", szText);
            }
        }

        /// <summary>
        /// Returns null when there is no image ID or the attachment is not an image. The attachment
        /// is fetched from the file store on each call.
        /// </summary>
        public Image getImage()
        {
            // get the image from the io store
            if (this.ImageID != UInt32.MaxValue)
            {
                AttachmentItem att = this.massStore.getFileStore().getFileByID(this.ImageID);
                if (att.AttachType == AttachmentType.IMAGE)
                {
                    System.Drawing.Image img = att.getImageObject();
                    Log.LogMessage("exam.item", LogLevel.INFO, "getimage={0}", img);
                    return img;
                }
            }
            return null;
        }

        public string Text
        {
            get { return this._text; }
            set { this._text = value; }
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        #region Object Equality Compairsons
        /// <summary>
        /// Items are equal when both text and image ID match exactly, e.g. two items with text "A"
        /// and no image. Subclasses check their own fields before calling this.
        /// </summary>
        public override bool Equals(object obj)
        {
            Item i = obj as Item;                                       // If possible; cast to an Item object
            if (i != null)                                              // Did the case suceed?
                if (this.Text == i.Text && this.ImageID == i.ImageID)   // are the text/imageID's a match?
                    return true;                                        // Items must be identical then.

            return false;
        }
        #endregion

        #region "XML Serialisation"

        /// <summary>
        /// Text is left out when null or empty, so it reads back as null. ImageID is always
        /// written, as UInt32.MaxValue when there is no image.
        /// </summary>
        public virtual void XmlSerialize(System.Xml.XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);

            if (!String.IsNullOrEmpty(this.Text))
                writer.WriteAttributeString(XML_TextTag, this.Text);
            writer.WriteAttributeString(XML_ImgTag, this.ImageID.ToString());

            writer.WriteEndElement();
        }

        /// <summary>
        /// Reads attributes only when the reader is on an Item element. MoveToElement then returns
        /// it to the element so the caller's reading continues from there.
        /// </summary>
        public virtual void PopulateFromXmlSerializer(XmlReader reader)
        {
            if (reader.Name == XML_ClassTag)
                if (reader.HasAttributes)
                {
                    while (reader.MoveToNextAttribute())
                    {
                        switch (reader.Name)
                        {
                            case XML_TextTag:
                                this.Text = Convert.ToString(reader.Value);
                                break;
                            case XML_ImgTag:
                                ImageID = UInt32.Parse(reader.Value);
                                break;
                            default:
                                break;
                        }
                    }
                }
                reader.MoveToElement();
        }
        #endregion


        /// <summary> Make a copy of this Item Without a Image on Database</summary>
        /// <returns></returns>
        internal object Clone()
        {
            // The copy names the same stored attachment through the same image ID. Subclasses hide
            // this method with new, so the static type at the call decides which Clone runs.
            return new Item(massStore)
            {
                _imgID = this._imgID,
                _text = this._text
            };
        }
    }

    /// <summary>
    /// x,y position of the answer item
    /// </summary>
    public class ItemLocation : Item
    {
        private Point _loc;
        private Size _size;

        public Point Location
        {
            get { return _loc; }
            set { _loc = value; }
        }

        public Size Size
        {
            get { return this._size; }
            set { this._size = value; }
        }

        /// <summary>
        /// Width and Height are read from Size and cannot be set on their own.
        /// </summary>
        public int Width
        {
            get { return _size.Width; }
        }

        public int Height
        {
            get { return _size.Height; }
        }

        public ItemLocation(IExamMassStore p_massStore) : base(p_massStore) { }

        public ItemLocation(IExamMassStore p_massStore, Point p_loc, Size p_size, string szText, uint imgID) : base(p_massStore, szText, imgID)
        {
            this.Location = p_loc;
            this.Size = p_size;
        }

        /// <summary>
        /// Size and location must match before the base text and image comparison; a plain Item or
        /// an ItemArea never equals an ItemLocation here.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj is ItemLocation)
            {
                ItemLocation i = (ItemLocation)obj;
                if (i.Size.Equals(Size))
                    if (i.Location.Equals(Location))
                        return base.Equals(i);
            }
            return false;
        }

        public override int GetHashCode()
        {
 	        return base.GetHashCode();
        }

        public const string XML_ClassTag = "ItemLocation";
        public const string XML_LocationTag = "Location";
        public const string XML_SizeTag = "Size";

        /// <summary>
        /// Location and size are written as "x,y" and "width,height", e.g. a point at 10,20 sized
        /// 30 by 40 gives Location="10,20" and Size="30,40".
        /// </summary>
        public override void XmlSerialize(System.Xml.XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
            writer.WriteAttributeString(XML_LocationTag, this.Location.X.ToString() + "," + this.Location.Y.ToString());
            writer.WriteAttributeString(XML_SizeTag, this.Size.Width.ToString() + "," + this.Size.Height.ToString());

            if (!String.IsNullOrEmpty(this.Text))
                writer.WriteAttributeString(XML_TextTag, this.Text);
            writer.WriteAttributeString(XML_ImgTag, this.ImageID.ToString());

            writer.WriteEndElement();
        }

        /// <summary>
        /// A location or size value with no comma is skipped and keeps its previous value;
        /// non-numeric parts make Convert.ToInt32 throw.
        /// </summary>
        public override void PopulateFromXmlSerializer(XmlReader reader)
        {
            if (reader.Name == XML_ClassTag)
                if (reader.HasAttributes)
                {
                    while (reader.MoveToNextAttribute())
                    {
                        switch (reader.Name)
                        {
                            case XML_TextTag:
                                this.Text = Convert.ToString(reader.Value);
                                break;
                            case XML_ImgTag:
                                ImageID = UInt32.Parse(reader.Value);
                                break;
                            case XML_LocationTag:
                                string[] loc = reader.Value.Split(new char[] { ',' });
                                if(loc.Length > 1)
                                    this.Location = new Point(Convert.ToInt32(loc[0]), Convert.ToInt32(loc[1]));
                                break;
                            case XML_SizeTag:
                                string[] sz = reader.Value.Split(new char[] { ',' });
                                if (sz.Length > 1)
                                    Size = new Size(Convert.ToInt32(sz[0]), Convert.ToInt32(sz[1]));
                                break;
                            default:
                                break;
                        }
                    }
                }
            reader.MoveToElement();
        }

        /// <summary> Make a copy of this Item Without a Image on Database</summary>
        /// <returns></returns>
        internal new object Clone()
        {
            // Copies position and size along with text and image ID; the copy points at the same
            // image ID rather than a new attachment.
            return new ItemLocation(this.MassStore)
            {
                ImageID = this.ImageID,
                Text = this.Text,
                _size = this._size,
                _loc = this._loc
            };
        }
    }

    /// <summary>
    /// x,y position of the answer item and area for HotSpot style questions
    /// </summary>
    public class ItemArea : Item
    {
        /// <summary>
        /// Region polygon: null, empty, or at least three points, as the setter enforces.
        /// </summary>
        private PointF[] _selectArea;
        private Color _DrawColor;

        /// <summary>
        /// Gets/Sets the position of the Answer Item
        /// </summary>
        public PointF[] selectArea
        {
            get { return this._selectArea; }
            // Null and empty arrays are accepted, but one or two points throw
            // InvalidDataException. HotSpot.Validate rejects the null and empty cases later.
            set
            {
                if (value != null)
                {
                    if (value.Length != 0)
                    {
                        if (value.Length < 3)
                            throw new System.IO.InvalidDataException("selPTs must have at least 3 PointF's inside");
                    }
                }

                this._selectArea = value;
            }
        }

        #region equals/hashcode for object compaision on the contents rather than the reference
        public override bool Equals(object obj)
        {
            if (obj is ItemArea)
            {
                ItemArea i = (ItemArea)obj;
                // Regions are equal when both are null or both hold the same points in the same
                // order; a null region and an empty array are not equal.
                if ((i.selectArea == null && this._selectArea == null) || (i.selectArea != null && this._selectArea != null && i.selectArea.SequenceEqual(this._selectArea)))
                    if (i.DrawColor.Equals(this._DrawColor))
                        return base.Equals(i);
            }
            return false;
        }

        public override int GetHashCode()
        {
 	        return base.GetHashCode();
        }
        #endregion



        public ItemArea(IExamMassStore p_massStore)
            : base(p_massStore) { }

        public ItemArea(IExamMassStore p_massStore, PointF[] selPTs, Color col, string szText, uint imgID) : 
            base(p_massStore, szText, imgID)
        {
            this.selectArea = selPTs;
            this.DrawColor = col;
        }

        /// <summary> The color to use when drawing the AnswerArea</summary>
        public Color DrawColor
        {
            get { return this._DrawColor; }
            // Color.Empty is stored as Color.Transparent, so an unset color reads back as
            // transparent.
            set{ this._DrawColor = (value == Color.Empty)?Color.Transparent: value; }
        }

        public const string XML_ClassTag = "ItemArea";
        public const string XML_SelectAreaTag = "SelectArea";
        public const string XML_DrawColor = "DrawColor";

        /// <summary>
        /// The region is written only when present, so loading an element without SelectArea leaves
        /// selectArea null; the color is always written.
        /// </summary>
        public override void XmlSerialize(System.Xml.XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
            
            if(this.selectArea != null)
                utils.SerializeHelper.XMLSerializePointFArray(writer, XML_SelectAreaTag, this.selectArea);
            utils.SerializeHelper.XMLSerializeColorAsAttrib(this.DrawColor, XML_DrawColor, writer);
            
            if (!String.IsNullOrEmpty(this.Text))
                writer.WriteAttributeString(XML_TextTag, this.Text);
            writer.WriteAttributeString(XML_ImgTag, this.ImageID.ToString());

            writer.WriteEndElement();
        }

        /// <summary>
        /// The region is assigned through the selectArea setter, so a stored region of one or two
        /// points throws InvalidDataException while loading.
        /// </summary>
        public override void PopulateFromXmlSerializer(XmlReader reader)
        {
            if (reader.Name == XML_ClassTag)
                if (reader.HasAttributes)
                {
                    while (reader.MoveToNextAttribute())
                    {
                        switch (reader.Name)
                        {
                            case XML_TextTag:
                                this.Text = Convert.ToString(reader.Value);
                                break;
                            case XML_ImgTag:
                                this.ImageID = UInt32.Parse(reader.Value);
                                break;
                            case XML_SelectAreaTag:
                                this.selectArea = SerializeHelper.XMLDeserializePointArray(reader.Value);
                                break;
                            case XML_DrawColor:
                                this.DrawColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                break;
                            default:
                                break;
                        }
                    }
                }
            reader.MoveToElement();
        }
        /// <summary> Make a copy of this Item Without a Image on Database</summary>
        /// <returns></returns>
        internal new object Clone()
        {
            // Fields are assigned directly, so the setter checks do not run. Arrays are reference
            // types, so the copy shares the same selectArea array instance.
            return new ItemArea(this.MassStore)
            {
                ImageID = this.ImageID,
                Text = this.Text,
                _selectArea = this._selectArea,
                _DrawColor = this._DrawColor
            };
        }
    }
}
