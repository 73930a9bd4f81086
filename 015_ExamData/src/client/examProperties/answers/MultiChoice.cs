/*
 * Models a multiple-choice question whose answer items, correct indices and user-selected indices
 * come from GeneralAnswer, and adds an optional cap on how many items may be marked correct.
 * Correct and user selections are stored as item indices and written as comma-separated attributes
 * on a single MultiChoice element, with the items themselves as child elements under an answers
 * element. The attachment methods extend the base versions to each item's image, and Clone
 * deep-copies the lists while sharing the mass store.
 */
using System;
using System.Text;
using System.Collections.Generic;
using Rect = System.Drawing.Rectangle;
using System.Xml;
using utils;
using stores;

namespace examdata.client.examProperties.answers
{
    [Serializable]
    public class MultiChoice : GeneralAnswer, ITaltetraSerializer
    {
        /// <summary>
        /// Hides the base constant, so XML_ClassTag inside this class means the MultiChoice element
        /// name when reading and writing.
        /// </summary>
        new public const string XML_ClassTag = "MultiChoice";
        public const string XML_MaxSelectTag = "MaxSelections";
        /// <summary>
        /// Zero means any number of items may be marked correct.
        /// </summary>
        protected int _maxToSelect = 0;

        public MultiChoice(IExamMassStore p_massStore) : base(p_massStore) { SetDefaults(); }

        public override bool containsAttachmentID(uint idx)
        {
            if (base.containsAttachmentID(idx))
                return true;
            // An item's image counts as an attachment of this question even when the base class
            // does not hold that ID.
            foreach (Item item in answers)
            {
                if (item.ImageID == idx)
                    return true;
            }
            return false;
        }

        public override bool hasAttachments()
        {
            if (base.hasAttachments())
                return true;
            foreach (Item item in answers)
            {
                if (item.ImageID != UInt32.MaxValue)
                    return true;
            }
            return false;
        }

        public override void saveAttachmentToStore(IFileStore iFileStore)
        {
            base.saveAttachmentToStore(iFileStore);
            // Copies each item image from this question's mass store into the target store under
            // the same ID, skipping items whose ID is UInt32.MaxValue.
            foreach (Item item in answers)
            {
                if (item.ImageID != UInt32.MaxValue)
                    iFileStore.updateFile(item.ImageID, this.massStore.getFileStore().getFileByID(item.ImageID));
            }
        }

        public override void AddAttachmentToStoreAsNew(IFileStore iFileStore)
        {
            base.AddAttachmentToStoreAsNew(iFileStore);
            // Maps old image IDs to new ones so that items sharing one image produce a single new
            // attachment, and later items reuse the new ID.
            Dictionary<uint, uint> idDict = new Dictionary<uint, uint>();

            foreach (Item item in answers)
            {
                if (item.ImageID != UInt32.MaxValue)
                {
                    if (idDict.ContainsKey(item.ImageID))
                        item.ImageID = idDict[item.ImageID];
                    else
                    {
                        AttachmentItem tmpAttachment = massStore.getFileStore().getFileByID(item.ImageID);
                        AttachmentItem newAttachment = iFileStore.addFile(tmpAttachment.Clone());
                        idDict.Add(item.ImageID, newAttachment.GetID());
                        item.ImageID = newAttachment.GetID();
                    }
                }
            }
        }

        internal override ValidateResult Validate()
        {
            // At least two items are needed. Correct answers are required only when marking is not
            // deferred.
            if (answers.Count < 2)
                return ValidateResult.MissingAnAnswer;
            if (!this.MarkLater && correctAnswers.Count == 0)
                return ValidateResult.MissingCorrectAnswer;
            return ValidateResult.Good;
        }

        public int MaxToSelect
        {
            get { return _maxToSelect; }
            set
            {
                if (value == 0)
                {
                    _maxToSelect = 0;
                    return;
                }
                _maxToSelect = value;
            }
        }

        /// <summary>
        /// Inserts the item through the base class, then records the same position as correct. The
        /// position therefore indexes the list after insertion.
        /// </summary>
        public virtual void addAnswer(Item answer, int position, bool isCorrect)
        {
            base.addAnswer(answer, position);

            if (isCorrect)
                this.addCorrectAnswer(position);
        }

        public bool addCorrectAnswer(int ansInd)
        {
            // The range check accepts any index from 0 through Count.
            if (ansInd < 0 || ansInd > answers.Count)
                throw new IndexOutOfRangeException(string.Format("position must be within range 0 to {0}", answers.Count));

            bool allowAdd = false;

            // A new index is allowed when there is no cap or when one more entry would still fit.
            // For example, with MaxToSelect 2 and one correct index, 2 >= 2 allows it; with two
            // correct indices, 2 >= 3 refuses it. The check counts existing entries, so it can
            // refuse an index that is already correct.
            if (this.MaxToSelect == 0)
                allowAdd = true;
            else if (this.MaxToSelect >= (correctAnswers.Count + 1))
                allowAdd = true;

            if (allowAdd)
            {
                // An index already present is not added again, but the call still returns true.
                if (!correctAnswers.Contains(ansInd))
                    correctAnswers.Add(ansInd);
                return true;
            }
            return false;
        }

        public void addUserAnswer(int ansInd)
        {
            if (ansInd < 0 || ansInd > answers.Count)
                throw new IndexOutOfRangeException(string.Format("position must be within range 0 to {0}", answers.Count - 1));
            // Repeated selections are ignored, so each index appears at most once when added
            // through this method.
            if (!userSelected.Contains(ansInd))
                userSelected.Add(ansInd);
        }

        public override void GenerateXmlStudent(XmlWriter writer)
        {
            // The mark is written only when it is neither unanswered nor needs-marking. As an
            // attribute, it must be written while the MultiChoice start tag is still open.
            if (this._mark != StaticValues.MARK_UNANSWERED)
                if (this._mark != StaticValues.MARK_NEEDSMARKING)
                    writer.WriteAttributeString(MultiChoice.XML_Mark, this._mark.ToString());

            if (this.userSelected.Count > 0)
            {
                StringBuilder buff = new StringBuilder();
                // Joins the indices with commas, for example [0,2] becomes "0,2". No attribute is
                // written when nothing is selected.
                foreach (int idx in userSelected)
                {
                    if (buff.Length > 0)
                        buff.Append(',');
                    buff.Append(idx);
                }
                writer.WriteAttributeString(XML_UserTag, buff.ToString());
            }
        }

        public override void PopulateFromXmlStudent(XmlReader reader)
        {
            do
            {
                // Only attributes on the MultiChoice element are read. The user indices are
                // appended to any that are already held.
                if (reader.Name == XML_ClassTag)
                    if (reader.HasAttributes)
                        while (reader.MoveToNextAttribute())
                            switch (reader.Name)
                            {
                                case XML_Mark:
                                    this.setMark(Convert.ToInt32(reader.Value));
                                    break;
                                case XML_UserTag:
                                    if (reader.Value.Length > 0)
                                        this.userSelected.AddRange(SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                    break;
                                default:
                                    break;
                            }
                // Returns to the element so that Read moves on to the next node rather than
                // staying among attributes.
                reader.MoveToElement();
            } while (reader.Read());
        }

        public override void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(MultiChoice.XML_ClassTag);
            writer.WriteAttributeString(MultiChoice.XML_MarkLaterTag, this._markLater.ToString());
            writer.WriteAttributeString(MultiChoice.XML_MarksPerItemTag, this._marksPerItem.ToString());
            writer.WriteAttributeString(MultiChoice.XML_TimeAllowedTag, this.TimeAllowed.ToString());
            writer.WriteAttributeString(MultiChoice.XML_MinSizeTag,
                this.MinSize.Width.ToString() + "," + this.MinSize.Height.ToString());
            writer.WriteAttributeString(MultiChoice.XML_MaxSelectTag, this._maxToSelect.ToString());

            SerializeHelper.XMLSerializeColorAsAttrib(BackColor, XML_BackColor, writer);
            SerializeHelper.XMLSerializeColorAsAttrib(ForeColor, XML_ForeColor, writer);

            // Correct indices are written as one comma-separated attribute, in list order, and
            // only when there are any.
            if (this.correctAnswers.Count > 0)
            {
                System.Text.StringBuilder buff = new System.Text.StringBuilder();
                foreach (int i in correctAnswers)
                {
                    if (buff.Length > 0)
                        buff.Append(',');
                    buff.Append(i);
                }
                writer.WriteAttributeString(XML_CorrectTag, buff.ToString());
            }

            if (this.background != UInt32.MaxValue)
                writer.WriteAttributeString(MultiChoice.XML_BackImgTag, this.background.ToString());

            // Called before the answers element is opened, because it writes attributes onto the
            // MultiChoice element.
            GenerateXmlStudent(writer);

            if (this.answers.Count > 0)
            {
                writer.WriteStartElement(XML_AnswersTag);
                foreach (Item item in this.answers)
                {
                    item.XmlSerialize(writer);
                }
                writer.WriteEndElement();
            }
            writer.WriteEndElement(); //MultiChoice
        }

        public override void PopulateFromXmlSerializer(XmlReader reader)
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
                                    case AnswerDetail.XML_MarkLaterTag: this._markLater = Convert.ToBoolean(reader.Value); break;
                                    case AnswerDetail.XML_Mark: this.setMark(Convert.ToInt32(reader.Value)); break;
                                    case AnswerDetail.XML_TimeAllowedTag: this.TimeAllowed = Convert.ToInt32(reader.Value); break;
                                    case AnswerDetail.XML_MarksPerItemTag: this._marksPerItem = Convert.ToInt32(reader.Value); break;
                                    case AnswerDetail.XML_BackImgTag: this.background = uint.Parse(reader.Value); break;
                                    case AnswerDetail.XML_MinSizeTag:
                                        string[] sizes = reader.Value.Split(new char[] { ',' });
                                        if (sizes.Length > 1)
                                            this.MinSize = new System.Drawing.Size(Convert.ToInt32(sizes[0]), Convert.ToInt32(sizes[1]));
                                        break;
                                    case AnswerDetail.XML_CorrectTag:
                                        // An empty attribute value adds nothing. A non-empty value
                                        // is split into integers and appended, so loading into a
                                        // non-empty object keeps the earlier entries.
                                        if (reader.Value.Length > 0)
                                            this.correctAnswers.AddRange(SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                        break;
                                    case AnswerDetail.XML_UserTag:
                                        if (reader.Value.Length > 0)
                                            this.userSelected.AddRange(SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                        break;
                                    // The stored value is set directly, without going through the
                                    // MaxToSelect setter.
                                    case XML_MaxSelectTag: _maxToSelect = Convert.ToInt32(reader.Value); break;
                                    case AnswerDetail.XML_BackColor: this.BackColor = utils.SerializeHelper.XMLDeserializeColorFromString(reader.Value); break;
                                    case AnswerDetail.XML_ForeColor: this.ForeColor = utils.SerializeHelper.XMLDeserializeColorFromString(reader.Value); break;
                                }
                            }
                            // Returns from the attributes to the element before the outer loop
                            // reads further.
                            reader.MoveToElement();
                        }
                        break;
                    case XML_AnswersTag:
                        using (XmlReader subReader = reader.ReadSubtree())
                        {
                            while (subReader.Read())
                            {
                                // Each Item element is handed the sub-reader positioned on it, and
                                // the populated item is appended in document order.
                                if (subReader.Name == "Item")
                                {
                                    Item item = new Item(this.massStore);
                                    item.PopulateFromXmlSerializer(subReader);
                                    this.answers.Add(item);
                                }
                            }
                        }
                        break;
                    default:
                        break;
                }
            } while (reader.Read());
        }

        public override object Clone()
        {
            // The lists are deep-copied so that edits to the clone do not reach the original,
            // while the mass store is shared.
            return new MultiChoice(this.massStore)
            {
                _mark = this._mark,
                _markLater = this._markLater,
                _marksPerItem = this._marksPerItem,
                _maxToSelect = this._maxToSelect,
                answers = StaticValues.DeepCopy(this.answers),
                correctAnswers = StaticValues.DeepCopy(this.correctAnswers),
                userSelected = StaticValues.DeepCopy(this.userSelected),
                BackColor = this.BackColor,
                background = this.background,
                FontFamily = this.FontFamily,
                FontSize = this.FontSize,
                ForeColor = this.ForeColor,
                implementsBackgroundImage = this.implementsBackgroundImage,
                MinSize = this.MinSize,
                TimeAllowed = this.TimeAllowed
            };
        }
    }// class
}
