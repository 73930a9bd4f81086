/*
 * Answer type where the student hands in a file, a comment or both, and any answer given is left
 * for marking rather than scored here. It is saved as one element carrying layout and marking
 * attributes, then the student part: a mark once one is given, the comment, and the handed-in item
 * as a child element. Reading walks the same reader for the element's attributes and an AttachItem
 * child, which becomes a fresh AttachmentItem.
 */
using System;
using System.Xml;
using utils;
using System.Drawing;
using System.Windows.Forms;
using stores;

namespace examdata.client.examProperties.answers
{
    public class Attachment : AnswerDetail
    {
        public const string XML_ClassTag = "Attach";
        public const string XML_CommentTag = "Comment";

        public Attachment(IExamMassStore p_massStore) : base(p_massStore)
        {
            this.implementsBackgroundImage = false;
            this.SetDefaults();
        }

        /// <summary>
        /// the AttachmentItem handed in by the student.
        /// </summary>
        public AttachmentItem attachment { get; set; }

        public String comment { get; set; }

        /// <summary>
        /// Never reports a problem, whatever the fields hold.
        /// </summary>
        internal override ValidateResult Validate()
        {
            return ValidateResult.Good;
        }

        /// <summary>
        /// Only an answer with neither an item nor a non-empty comment counts as unanswered. Either
        /// one on its own yields the needs-marking value.
        /// </summary>
        protected override int markExam()
        {
            if (attachment == null && String.IsNullOrEmpty(this.comment))
            {
                return StaticValues.MARK_UNANSWERED;
            }
            else
            {
                return StaticValues.MARK_NEEDSMARKING;
            }
        }

        /// <summary>
        /// Fixed value, the same one ColourPic returns.
        /// </summary>
        public override int maxMarks()
        {
            return -2;
        }

        /// <summary>
        /// Writes onto an element the caller has already opened. The mark is left out while it is
        /// still the unanswered or needs-marking value. The comment is always written, empty when
        /// null, and it has to come before the item, since an XmlWriter cannot add attributes after
        /// child content.
        /// </summary>
        public override void GenerateXmlStudent(XmlWriter writer)
        {
            if ((this._mark != StaticValues.MARK_UNANSWERED) && (_mark != StaticValues.MARK_NEEDSMARKING))
            {
                writer.WriteAttributeString(XML_Mark, _mark.ToString());
            }

            writer.WriteAttributeString(XML_CommentTag, this.comment == null ? "" : this.comment);

            if (this.attachment != null)
            {
                this.attachment.XmlSerialize(writer);
            }
        }

        /// <summary>
        /// Reads mark and comment from the Attach element's attributes. An AttachItem child
        /// replaces any held item with a new one read from that child's subtree. The do-while
        /// checks the current node before the first Read, so a reader already on the element is not
        /// skipped past.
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
                                    case XML_CommentTag:
                                        this.comment = reader.Value;
                                        break;
                                }
                            }
                        }
                        reader.MoveToElement();
                        break;
                    case "AttachItem":
                        //setup the right answer item
                        XmlReader inner = reader.ReadSubtree();
                        using (inner)
                        {
                            this.attachment = new AttachmentItem();
                            this.attachment.PopulateFromXmlSerializer(inner);
                        }
                        break;
                }
            } while (reader.Read());
        }

        /// <summary>
        /// The layout and marking attributes go first, because GenerateXmlStudent adds more
        /// attributes and then a child element to the same open element. MinSize is written as
        /// width,height, e.g. 200,150.
        /// </summary>
        public override void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(Attachment.XML_ClassTag);

            writer.WriteAttributeString(XML_MarkLaterTag, this._markLater.ToString());
            writer.WriteAttributeString(XML_MarksPerItemTag, this._marksPerItem.ToString());
            writer.WriteAttributeString(XML_TimeAllowedTag, this.TimeAllowed.ToString());
            writer.WriteAttributeString(XML_MinSizeTag, this.MinSize.Width.ToString() + "," + this.MinSize.Height.ToString());
            SerializeHelper.XMLSerializeColorAsAttrib(this.BackColor, XML_BackColor, writer);
            SerializeHelper.XMLSerializeColorAsAttrib(this.ForeColor, XML_ForeColor, writer);

            this.GenerateXmlStudent(writer);

            writer.WriteEndElement();
        }

        /// <summary>
        /// Reads the full saved form. MarkLater is parsed from the True or False text that
        /// bool.ToString wrote, and Convert throws on non-numeric numbers.
        /// </summary>
        public override void PopulateFromXmlSerializer(XmlReader reader)
        {
            do
            {
                switch (reader.Name)
                {
                    case Attachment.XML_ClassTag:
                        if (reader.HasAttributes)
                        {
                            while (reader.MoveToNextAttribute())
                            {
                                switch (reader.Name)
                                {
                                    case XML_MarkLaterTag:
                                        this.MarkLater = Convert.ToBoolean(reader.Value);
                                        break;
                                    case XML_Mark:
                                        this.setMark(Convert.ToInt32(reader.Value));
                                        break;
                                    case XML_TimeAllowedTag:
                                        this.TimeAllowed = Convert.ToInt32(reader.Value);
                                        break;
                                    case XML_MarksPerItemTag:
                                        this.MarksPerItem = Convert.ToInt32(reader.Value);
                                        break;
                                    case XML_MinSizeTag:
                                        // A MinSize of 200,150 becomes Size(200, 150); a value
                                        // without a comma is ignored and the old size kept.
                                        string[] vals = reader.Value.Split(new char[] { ',' });
                                        if (vals.Length > 1)
                                        {
                                            this.MinSize = new Size(Convert.ToInt32(vals[0]), Convert.ToInt32(vals[1]));
                                        }
                                        break;
                                    case XML_CommentTag:
                                        comment = reader.Value;
                                        break;
                                    case XML_BackColor:
                                        this.BackColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                        break;
                                    case XML_ForeColor:
                                        this.ForeColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                        break;
                                }
                            }
                        }
                        reader.MoveToElement();
                        break;
                    case "AttachItem":
                        //setup the right answer item
                        XmlReader inner = reader.ReadSubtree();
                        using (inner)
                        {
                            attachment = new AttachmentItem();
                            attachment.PopulateFromXmlSerializer(inner);
                            utils.Log.LogMessage("exam.client.filestore", utils.LogLevel.DEBUG, "attachment desirialized id=" + attachment.GetID());
                        }

                        break;
                }
            } while (reader.Read());
        }

        /// <summary>
        /// Copies field by field into a new instance. The handed-in item is shared by reference,
        /// not copied, so changes to it show in both.
        /// </summary>
        public override object Clone()
        {
            Attachment clone = new Attachment(massStore);
            clone._mark = this._mark;
            clone._markLater = this._markLater;
            clone._marksPerItem = this._marksPerItem;
            clone.attachment = this.attachment;
            clone.BackColor = this.BackColor;
            clone.background = this.background;
            clone.comment = this.comment;
            clone.FontFamily = this.FontFamily;
            clone.FontSize = this.FontSize;
            clone.ForeColor = this.ForeColor;
            clone.implementsBackgroundImage = this.implementsBackgroundImage;
            clone.massStore = this.massStore;
            clone.MinSize = this.MinSize;
            clone.TimeAllowed = this.TimeAllowed;
            return clone;
        }
    }
}
