/*
 * Answer type where the student colours an image using a palette of colours; marking always
 * returns the needs-marking value. Setting the resulting image or the palette flags the answer for
 * saving, and a default palette is created the first time it is read if none was set. Saving
 * writes layout attributes, the student part (a given mark and the coloured image) and the palette
 * inside one element. Loading walks the same reader to restore them, with the loading flag raised
 * for the whole parse.
 */
using System;
using System.Xml;
using System.Drawing;
using System.Windows.Forms;
using utils;
using stores;

namespace examdata.client.examProperties.answers
{
    public class ColourPic : AnswerDetail
    {
        /// <summary>
        /// the xml serialization name of this class.
        /// </summary>
        public const string XML_ClassTag = "ColourPic";

        /// <summary>
        /// the xml serialization name for the image..
        /// </summary>
        public const string XML_BaseImageTag = "BaseImage";

        /// <summary>
        /// the xml serialization name for the resulting image.
        /// </summary>
        public const string XML_ResultImgTag = "ResultImg";

        /// <summary>
        /// The image the student has coloured if there is one available.
        /// </summary>
        private Image _resultImg;

        /// <summary>
        /// The colors that are available to this question.
        /// </summary>
        private PaletteConfig _palette;

        /// <summary>
        /// Gets the image coloured by the student.
        /// </summary>
        public Image resultingImg
        {
            get
            {
                return _resultImg;
            }
            set
            {
                _resultImg = value;
                // Every set, including the one made while loading, flags the answer for saving.
                updateMeInStore();
            }
        }

        /// <summary>
        /// Gets the available colors for this question.
        /// </summary>
        public PaletteConfig PaletteObj
        {
            // Creates a default palette on first read, so the getter does not return null and
            // XmlSerialize always writes a palette.
            get
            {
                if (_palette == null)
                {
                    PaletteConfig pc = new PaletteConfig();
                    pc.SetDefaultPalette();
                    _palette = pc;
                }
                return _palette;
            }
            set
            {
                _palette = value;
                updateMeInStore();
            }
        }

        /// <summary>
        /// Initalizes a new object and sets up default system values and misc. 	
        /// </summary>
        /// <param name="p_massStore"></param>
        public ColourPic(IExamMassStore p_massStore)
            : base(p_massStore)
        {
            // The saved form never carries MarkLater, so a loaded answer keeps the value set here.
            this.SetDefaults();
            this.MarkLater = true;
        }

        internal override ValidateResult Validate()
        {
            // Needs at least two palette colours; one or none reports a missing answer.
            if (PaletteObj == null || PaletteObj.NumOfPaletteColors < 2)
                return ValidateResult.MissingAnAnswer;

            return ValidateResult.Good;
        }

        /// <summary>
        /// //I can't know the state of the colour pic without having a second copy of the image to compare to.
        /// </summary>
        /// <returns></returns>
        protected override int markExam()
        {
            return StaticValues.MARK_NEEDSMARKING;
        }

        public override int maxMarks()
        {
            return -2; //must be marked by a person;
        }

        /// <summary>
        /// Adds to the element the caller has open. The mark goes in only when it is a given mark
        /// rather than the unanswered or needs-marking value. The coloured image follows as a
        /// ResultImg element when there is one.
        /// </summary>
        public override void GenerateXmlStudent(XmlWriter writer)
        {
            if ((this._mark != StaticValues.MARK_UNANSWERED) && (_mark != StaticValues.MARK_NEEDSMARKING))
            {
                writer.WriteAttributeString(XML_Mark, _mark.ToString());
            }

            if (this.resultingImg != null)
            {
                SerializeHelper.XMLSerializeImage(writer, resultingImg, XML_ResultImgTag);
            }

        }

        /// <summary>
        /// On the ColourPic element it reads the mark, returns from the attributes to the element,
        /// then reads to the end of the reader looking for ResultImg. The outer loop therefore
        /// finds the reader exhausted and stops.
        /// </summary>
        public override void PopulateFromXmlStudent(XmlReader reader)
        {
            do
            {
                switch (reader.Name)
                {
                    case XML_ClassTag:
                        if (reader.HasAttributes)
                        {
                            while (reader.MoveToNextAttribute())
                            {
                                switch (reader.Name)
                                {
                                    case XML_Mark:
                                        this.setMark(Convert.ToInt32(reader.Value));
                                        break;
                                }
                            }
                        }
                        reader.MoveToElement();
                        do
                        {
                            switch (reader.Name)
                            {
                                case XML_ResultImgTag:
                                    this.resultingImg = SerializeHelper.XMLDeserializeImage(reader, XML_ResultImgTag);
                                    break;
                            }
                        } while (reader.Read());
                        break;
                }
            } while (reader.Read());
        }

        public override void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);

            // MarksPerItem is written from the backing field and read back into it directly, not
            // through the property.
            writer.WriteAttributeString(XML_MarksPerItemTag, this._marksPerItem.ToString());
            writer.WriteAttributeString(XML_TimeAllowedTag, this.TimeAllowed.ToString());
            writer.WriteAttributeString(XML_MinSizeTag, this.MinSize.Width.ToString() + "," + this.MinSize.Height.ToString());
            SerializeHelper.XMLSerializeColorAsAttrib(this.BackColor, XML_BackColor, writer);
            SerializeHelper.XMLSerializeColorAsAttrib(this.ForeColor, XML_ForeColor, writer);
            // UInt32.MaxValue is skipped, so the attribute appears only for other ids. On load,
            // its absence leaves background as it was.
            if (this.background != UInt32.MaxValue)
                writer.WriteAttributeString(XML_BackImgTag, background.ToString());

            // Student attributes and the image come after the layout attributes and before the
            // palette, since attributes cannot be written once a child element has started.
            this.GenerateXmlStudent(writer);

            if (this.PaletteObj != null)
                this.PaletteObj.XmlSerialize(writer);

            writer.WriteEndElement();
        }

        public override void PopulateFromXmlSerializer(XmlReader reader)
        {
            this.loading = true;
            do
            {
                switch (reader.Name)
                {
                    case ColourPic.XML_ClassTag:
                        if (reader.HasAttributes)
                        {
                            while (reader.MoveToNextAttribute())
                            {
                                switch (reader.Name)
                                {
                                    case XML_MarksPerItemTag:
                                        this._marksPerItem = Convert.ToInt32(reader.Value);
                                        break;
                                    case XML_Mark:
                                        this.setMark(Convert.ToInt32(reader.Value));
                                        break;
                                    case XML_TimeAllowedTag:
                                        this.TimeAllowed = Convert.ToInt32(reader.Value);
                                        break;
                                    case XML_MinSizeTag:
                                        string[] vals = reader.Value.Split(new char[] { ',' });
                                        if (vals.Length > 1)
                                        {
                                            this.MinSize = new Size(Convert.ToInt32(vals[0]), Convert.ToInt32(vals[1]));
                                        }
                                        break;
                                    case XML_BackImgTag:
                                        // uint.Parse throws on a non-numeric or negative id.
                                        this.background = uint.Parse(reader.Value);
                                        break;
                                    case XML_BackColor:
                                        this.BackColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                        break;
                                    case XML_ForeColor:
                                        this.ForeColor =SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                        break;
                                }
                            }

                        }
                        reader.MoveToElement();
                        // After the attributes, reads forward through the rest of the reader for
                        // child elements. The palette is filled from this same reader, not a
                        // subtree, so it reads on from the PaletteConfig node.
                        do
                        {
                            switch (reader.Name)
                            {
                                case "PaletteConfig":
                                    // Setting the palette through the property also flags the
                                    // answer for saving.
                                    this.PaletteObj = new PaletteConfig();
                                    this.PaletteObj.PopulateFromXmlSerializer(reader);
                                    break;
                                case XML_ResultImgTag:
                                    this.resultingImg = SerializeHelper.XMLDeserializeImage(reader, XML_ResultImgTag);
                                    break;
                            }
                        } while (reader.Read());
                        break;
                }
            } while (reader.Read());
            this.loading = false;
        }

        /// <summary>
        /// Unlike Attachment, the palette and the image are copied, so the clone can be recoloured
        /// without touching this answer. The MarkLater value the constructor set is then
        /// overwritten with this object's value.
        /// </summary>
        public override object Clone()
        {
            ColourPic cp = new ColourPic(this.massStore);
            cp._mark = this._mark;
            cp._markLater = this._markLater;
            cp._marksPerItem = this._marksPerItem;
            cp._palette = this._palette == null ? null : this._palette.Clone();
            cp._resultImg = this._resultImg == null ? null : (Image) this._resultImg.Clone();
            cp.BackColor = this.BackColor;
            cp.background = this.background;
            cp.FontFamily = this.FontFamily;
            cp.FontSize = this.FontSize;
            cp.ForeColor = this.ForeColor;
            cp.implementsBackgroundImage = this.implementsBackgroundImage;
            cp.massStore = this.massStore;
            cp.MinSize = this.MinSize;
            cp.TimeAllowed = this.TimeAllowed;
            return cp;
        }
    }
}
