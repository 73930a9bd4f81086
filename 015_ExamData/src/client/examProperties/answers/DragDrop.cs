/*
 * Models a question in which answer pieces are placed on an area and marked by matching the user's
 * placements against a set of correct placements. Each piece is an ItemLocation with a size, a
 * location, an optional image ID and text. Four lists are kept: available answers, correct
 * placements, the user's placements and an ordered storyboard. The editing methods fill these
 * lists, markExam compares the user list with the correct list, and XmlSerialize with
 * PopulateFromXmlSerializer saves and restores all four lists. GenerateXmlStudent and
 * PopulateFromXmlStudent handle only the mark and the user's placements, and the attachment
 * methods walk all four lists for image IDs, treating UInt32.MaxValue as no image.
 */
using examdata.client.examProperties.answers;
using stores;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Xml;
using utils;

namespace examdata.client.examProperties.answers
{
    /// <summary>
    /// while it doesn't do join the dots in the DND commands I've called it that as it's drag and drop in 
    /// location not on text. It's a "bigger" drag and drop in that it allows you to create a storyboard.
    /// Currently the story board is incredibly basic, just the ordering of the imaged answers.
    /// </summary>
    public class DragDrop : AnswerDetail
    {
        /// <summary>
        /// XML_ClassTag is the element wrapping the whole question and is matched by both loaders;
        /// XML_StoryboardTag wraps the storyboard items.
        /// </summary>
        public const String XML_ClassTag = "DragDrop";
        public const String XML_StoryboardTag = "Storyboard";

        /// <summary>
        /// Pieces offered to the user; addAnswer keeps this list free of duplicates by checking
        /// with IndexOf, and so with ItemLocation equality.
        /// </summary>
        protected List<ItemLocation> listOfAnswers = new List<ItemLocation>();
        /// <summary>
        /// Placements that markExam scores against; their count is the full mark in all-needed mode
        /// and is the input to maxMarks.
        /// </summary>
        protected List<ItemLocation> correctAnswers = new List<ItemLocation>();
        /// <summary>
        /// The user's placements in the order they were added; addUserAnswer does not check for
        /// duplicates, so each copy is looked up on its own by markExam.
        /// </summary>
        protected List<ItemLocation> userSelected = new List<ItemLocation>();
        /// <summary>
        /// Ordered sequence of pieces; only its order and membership are kept, and markExam never
        /// reads it.
        /// </summary>
        protected List<ItemLocation> storyboard = new List<ItemLocation>();

        public DragDrop(IExamMassStore p_massStore)
            : base(p_massStore)
        {
            SetDefaults();
        }
        public virtual List<ItemLocation> Answers { get { return listOfAnswers; } }
        public virtual List<ItemLocation> CorrectAnswers { get { return correctAnswers; } }
        public List<ItemLocation> UserAnswers { get { return userSelected; } }
        public virtual List<ItemLocation> Storyboard { get { return storyboard; } }
        /// <summary>
        /// Reports whether the base or any item in the four lists refers to attachment idx; the
        /// lists are searched in turn and the first hit returns true.
        /// </summary>
        public override bool containsAttachmentID(uint idx)
        {
            if (base.containsAttachmentID(idx))
                return true;

            foreach (ItemLocation answer in listOfAnswers)
                if (answer.ImageID == idx)
                    return true;
            foreach (ItemLocation answer in correctAnswers)
                if (answer.ImageID == idx)
                    return true;
            foreach (ItemLocation answer in userSelected)
                if (answer.ImageID == idx)
                    return true;
            foreach (ItemLocation answer in storyboard)
                if (answer.ImageID == idx)
                    return true;

            return false;
        }
        /// <summary>
        /// True when the base has attachments or when any item in any list has an ImageID other
        /// than UInt32.MaxValue, the value this class treats as no image.
        /// </summary>
        public override bool hasAttachments()
        {
            if (base.hasAttachments()) return true;
            foreach (ItemLocation answer in listOfAnswers)
                if (answer.ImageID != UInt32.MaxValue)
                    return true;
            foreach (ItemLocation answer in correctAnswers)
                if (answer.ImageID != UInt32.MaxValue)
                    return true;
            foreach (ItemLocation answer in userSelected)
                if (answer.ImageID != UInt32.MaxValue)
                    return true;
            foreach (ItemLocation answer in storyboard)
                if (answer.ImageID != UInt32.MaxValue)
                    return true;
            return false;
        }

        #region modification functions
        /// <summary>
        /// Inserts answer unless an equal item is already present, and clamps index: a negative
        /// index puts it first and an index past the last slot appends it, e.g. with three items
        /// index 7 adds it as the fourth.
        /// </summary>
        public virtual void addStoryboard(ItemLocation answer, int index)
        {
            if (storyboard.IndexOf(answer) == -1)
            {
                if (index < 0)
                    storyboard.Insert(0, answer);
                else if (index > storyboard.Count - 1)
                    storyboard.Add(answer);
                else
                    storyboard.Insert(index, answer);
            }
        }
        /// <summary>
        /// Same clamped, duplicate-free insert as addStoryboard, applied to the answer pool.
        /// </summary>
        public virtual void addAnswer(ItemLocation answer, int index)
        {
            if (listOfAnswers.IndexOf(answer) == -1)
            {
                if (index < 0)
                    listOfAnswers.Insert(0, answer);
                else if (index > listOfAnswers.Count - 1)
                    listOfAnswers.Add(answer);
                else
                    listOfAnswers.Insert(index, answer);
            }
        }

        /// <summary>
        /// Needs at least one answer and one user placement; correct placements are required only
        /// when marking is not deferred with MarkLater.
        /// </summary>
        internal override ValidateResult Validate()
        {
            if (listOfAnswers.Count < 1 || UserAnswers.Count < 1)
                return ValidateResult.MissingAnAnswer;
            if (!MarkLater && this.correctAnswers.Count == 0)
                return ValidateResult.MissingCorrectAnswer;
            return ValidateResult.Good;
        }

        public void removeAnswer(ItemLocation answer)
        {
            listOfAnswers.Remove(answer);
        }

        public void removeCorrectAnswer(ItemLocation answer)
        {
            correctAnswers.Remove(answer);
        }

        /// <summary>
        /// Unlike addUserAnswer, this skips an item already found by Contains, so each correct
        /// placement is counted once toward the all-needed total.
        /// </summary>
        public void addCorrectAnswer(ItemLocation answer)
        {
            if (!correctAnswers.Contains(answer))
                correctAnswers.Add(answer);
        }

        public void removeStoryBoard(ItemLocation answer)
        {
            storyboard.Remove(answer);
        }

        public void ClearUserAnswers()
        {
            userSelected.Clear();
        }


        public void removeUserAnswer(ItemLocation answer)
        {
            userSelected.Remove(answer);
        }

        public void addUserAnswer(ItemLocation answer)
        {
            userSelected.Add(answer);
        }
        #endregion

        #region stuff
        /// <summary>
        /// Returns the deferred or unanswered marker first; otherwise each user placement scans the
        /// correct list and counts at most one hit, which needs equal Size, equal Location, equal
        /// ImageID and equal Text.
        /// </summary>
        protected override Int32 markExam()
        {
            if (MarkLater) return StaticValues.MARK_NEEDSMARKING;

            if (userSelected.Count == 0) return StaticValues.MARK_UNANSWERED;

            int numRight = 0;
            // When size and location agree but the content differs, a placement holding an image
            // or non-empty text ends its scan at once; an empty placement goes on to the later
            // correct entries.
            foreach (ItemLocation userAnswer in userSelected)
            {
                foreach (ItemLocation correctAnswer in correctAnswers)
                {
                    Size userAnswerSize = userAnswer.Size;
                    Size correctAnswerSize = correctAnswer.Size;
                    if (userAnswerSize.Equals(correctAnswerSize)) //test for same shape e.g. image and image or text and text
                    {
                        if (userAnswer.Location.Equals(correctAnswer.Location))
                        {
                            if (userAnswer.ImageID == correctAnswer.ImageID && userAnswer.Text == correctAnswer.Text)
                            {
                                numRight++;
                                break;
                            }
                            else
                            {
                                // we have differences, one will be image and one will be text as we have already compared size
                                if (userAnswer.ImageID != UInt32.MaxValue
                                    || !string.IsNullOrEmpty(userAnswer.Text))
                                {
                                    // the user answer is wrong
                                    break;
                                }
                            }
                        }
                    }

                }
            }
            // In all-needed mode the result is 1 only if the hits equal the number of correct
            // placements, else 0; otherwise each hit earns MarksPerItem, e.g. 2 hits at 3 marks
            // each give 6.
            if (MarksPerItem == StaticValues.MARKSPERITEM_ALLNEEDED)
            {
                if (numRight == this.correctAnswers.Count)
                    return 1;
                else
                    return 0;
            }

            return numRight * MarksPerItem;
        }

        public override Int32 maxMarks()
        {
            return AnswerUtils.maxMarks(correctAnswers.Count, MarksPerItem);
        }

        /// <summary>
        /// Writes attributes onto the element already open, so it must run before any child element
        /// is started; the mark is written only when it is a real score, not the unanswered or
        /// needs-marking marker.
        /// </summary>
        public override void GenerateXmlStudent(System.Xml.XmlWriter writer)
        {
            if (_mark != StaticValues.MARK_UNANSWERED && _mark != StaticValues.MARK_NEEDSMARKING)
                writer.WriteAttributeString(XML_Mark, _mark.ToString());

            writer.WriteStartElement(XML_UserTag);
            foreach (ItemLocation user in userSelected)
                user.XmlSerialize(writer);
            writer.WriteEndElement();
        }

        /// <summary>
        /// Reads to the end of the given subtree and appends a new ItemLocation for every node
        /// named ItemLocation; the target list is not cleared here, so a caller that needs a fresh
        /// list clears it first, as PopulateFromXmlStudent does.
        /// </summary>
        protected void populateAnswers(XmlReader reader, List<ItemLocation> itemList)
        {
            while (reader.Read())
            {
                if (reader.Name == "ItemLocation")
                {
                    ItemLocation il = new ItemLocation(base.massStore);
                    il.PopulateFromXmlSerializer(reader);

                    itemList.Add(il);
                }
            }
        }

        /// <summary>
        /// Walks every node: on the class element it picks up the mark attribute and moves back to
        /// the element, and on the user element it replaces userSelected with the items in that
        /// subtree.
        /// </summary>
        public override void PopulateFromXmlStudent(XmlReader reader)
        {
            do
            {
                switch (reader.Name)
                {
                    case XML_ClassTag:
                        if (reader.HasAttributes)
                            while (reader.MoveToNextAttribute())
                            {
                                if (reader.Name == XML_Mark)
                                {
                                    setMark(Convert.ToInt32(reader.Value));
                                }
                            }
                        reader.MoveToElement();
                        break;
                    case XML_UserTag:
                        this.userSelected.Clear();
                        populateAnswers(reader.ReadSubtree(), this.userSelected);
                        break;
                }
            } while (reader.Read());
        }

        /// <summary>
        /// Every attribute of the class element, including the mark written by GenerateXmlStudent,
        /// must come before the first child, which is why the user element is written after the
        /// colour and background attributes and before the storyboard, answers and correct
        /// elements.
        /// </summary>
        public override void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
            writer.WriteAttributeString(XML_MarkLaterTag, this._markLater.ToString());
            writer.WriteAttributeString(XML_MarksPerItemTag, this._marksPerItem.ToString());
            writer.WriteAttributeString(XML_TimeAllowedTag, TimeAllowed.ToString());
            writer.WriteAttributeString(XML_MinSizeTag, MinSize.Width.ToString() + "," + MinSize.Height.ToString());

            SerializeHelper.XMLSerializeColorAsAttrib(BackColor, XML_BackColor, writer);
            SerializeHelper.XMLSerializeColorAsAttrib(ForeColor, XML_ForeColor, writer);
            // The background attribute is left out when background casts to UInt32.MaxValue, so on
            // loading the existing value is kept.
            if ((UInt32)this.background != UInt32.MaxValue)
                writer.WriteAttributeString(XML_BackImgTag, this.background.ToString());

            this.GenerateXmlStudent(writer);      // user attempt

            writer.WriteStartElement(XML_StoryboardTag);
            foreach (ItemLocation answer in this.storyboard)
                answer.XmlSerialize(writer);
            writer.WriteEndElement();

            // answers
            writer.WriteStartElement(XML_AnswersTag);
            foreach (ItemLocation answer in this.listOfAnswers)
                answer.XmlSerialize(writer);
            writer.WriteEndElement();

            writer.WriteStartElement(XML_CorrectTag);
            foreach (ItemLocation answer in this.correctAnswers)
                answer.XmlSerialize(writer);
            writer.WriteEndElement();

            writer.WriteEndElement();
        }

        /// <summary>
        /// Dispatches on each node name until the reader runs out; each list element's subtree is
        /// appended to its list without clearing it, and the class element's attributes are parsed
        /// one by one, with unknown names ignored.
        /// </summary>
        public override void PopulateFromXmlSerializer(XmlReader reader)
        {
            // if we find none of the next states we'll end up exiting the loop 

            do
            {
                switch (reader.Name)
                {
                    case XML_AnswersTag:
                        populateAnswers(reader.ReadSubtree(), listOfAnswers);
                        break;
                    case XML_CorrectTag:
                        populateAnswers(reader.ReadSubtree(), correctAnswers);
                        break;

                    case XML_UserTag:
                        populateAnswers(reader.ReadSubtree(), userSelected);
                        break;
                    case XML_StoryboardTag:
                        populateAnswers(reader.ReadSubtree(), this.storyboard);
                        break;

                    // main tag, this should have its attributes parsed here..
                    case XML_ClassTag:
                        if (!reader.HasAttributes)
                            break;

                        while (reader.MoveToNextAttribute())
                        {
                            Log.LogMessage("exam.DDstory", LogLevel.Verbose, " {0}={1}", reader.Name, reader.Value);
                            switch (reader.Name)
                            {
                                case XML_MarkLaterTag:
                                    _markLater = Convert.ToBoolean(reader.Value);
                                    break;
                                case XML_Mark:
                                    setMark(Convert.ToInt32(reader.Value));
                                    break;
                                case XML_TimeAllowedTag:
                                    TimeAllowed = Convert.ToInt32(reader.Value);
                                    break;
                                case XML_MarksPerItemTag:
                                    _marksPerItem = Convert.ToInt32(reader.Value);
                                    break;
                                case XML_MinSizeTag:
                                    // XmlSerialize stores MinSize as width and height joined by a
                                    // comma, e.g. 200,150; a value without a comma leaves MinSize
                                    // unchanged.
                                    string[] sizeValues = reader.Value.Split(new char[] { ',' });

                                    if (sizeValues.Length > 1)
                                        MinSize = new System.Drawing.Size(Convert.ToInt32(sizeValues[0]), Convert.ToInt32(sizeValues[1]));
                                    break;
                                case XML_BackImgTag:
                                    this.background = UInt32.Parse(reader.Value);
                                    break;
                                case XML_BackColor:
                                    BackColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                    break;
                                case XML_ForeColor:
                                    ForeColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                    break;
                            }
                        }
                        reader.MoveToElement();
                        break;
                }

            } while (reader.Read());
        }

        /// <summary>
        /// Copies each referenced image from the mass store's file store into iFileStore under its
        /// existing ID, list by list, skipping items whose ImageID is UInt32.MaxValue.
        /// </summary>
        public override void saveAttachmentToStore(IFileStore iFileStore)
        {
            base.saveAttachmentToStore(iFileStore);
            // the store already has attachments that don't exist in here any longer.
            foreach (Item answer in this.listOfAnswers)
                if (answer.ImageID != UInt32.MaxValue)
                    iFileStore.updateFile(answer.ImageID, base.massStore.getFileStore().getFileByID(answer.ImageID));
            foreach (Item answer in this.correctAnswers)
                if (answer.ImageID != UInt32.MaxValue)
                    iFileStore.updateFile(answer.ImageID, base.massStore.getFileStore().getFileByID(answer.ImageID));
            foreach (Item answer in this.storyboard)
                if (answer.ImageID != UInt32.MaxValue)
                    iFileStore.updateFile(answer.ImageID, base.massStore.getFileStore().getFileByID(answer.ImageID));
            foreach (Item answer in this.userSelected)
                if (answer.ImageID != UInt32.MaxValue)
                    iFileStore.updateFile(answer.ImageID, base.massStore.getFileStore().getFileByID(answer.ImageID));
        }
        /// <summary>
        /// Adds each referenced image to iFileStore as a new file and rewrites the item's ImageID
        /// to the ID that the store returns, so the question itself changes and must be saved again
        /// afterwards.
        /// </summary>
        public override void AddAttachmentToStoreAsNew(IFileStore iFileStore)
        {
            base.AddAttachmentToStoreAsNew(iFileStore);

            // the store already has attachments that don't exist in here any longer.
            // if we have multiple attachments with the same id then we need to resolve to a single ID
            // this will change the exam data so we'll need to saveexam afterwards as well as addAttachmentToStore
            Dictionary<uint, uint> newIDs = new Dictionary<uint, uint>();

            // The combined list holds the same item objects as the four fields, so setting ImageID
            // below updates the question's own items.
            List<ItemLocation> itemAttachmentsList = new List<ItemLocation>(this.listOfAnswers);
            itemAttachmentsList.AddRange(this.correctAnswers);
            itemAttachmentsList.AddRange(this.userSelected);
            itemAttachmentsList.AddRange(this.storyboard);

            // newIDs maps each old ID to its new one so that a shared image is added only once: if
            // two items use ID 5 and the first clone gets ID 12, the second item is simply set to
            // 12.
            foreach (Item item in itemAttachmentsList)
            {
                if (item.ImageID != UInt32.MaxValue)
                {
                    // have we already added this attachment?
                    if (newIDs.ContainsKey(item.ImageID))
                        item.ImageID = newIDs[item.ImageID];
                    else
                    {
                        // add a new attachment
                        AttachmentItem att = base.massStore.getFileStore().getFileByID(item.ImageID);
                        AttachmentItem newAttachment = iFileStore.addFile(att.Clone() as AttachmentItem);
                        // add lookup table
                        newIDs.Add(item.ImageID, newAttachment.GetID());
                        // update current id in store.
                        item.ImageID = newAttachment.GetID();
                    }
                }
            }
        }

        /// <summary>
        /// Copies the marking settings, appearance and timing, and passes each of the four lists
        /// through StaticValues.DeepCopy instead of assigning the same list objects.
        /// </summary>
        public override object Clone()
        {
            DragDrop newAnswerDetail = new DragDrop(massStore);

            newAnswerDetail._mark = this._mark;
            newAnswerDetail._markLater = this._markLater;
            newAnswerDetail._marksPerItem = this._marksPerItem;

            newAnswerDetail.BackColor = this.BackColor;
            newAnswerDetail.background = this.background;

            newAnswerDetail.correctAnswers = (List<ItemLocation>)StaticValues.DeepCopy<ItemLocation>(this.correctAnswers);
            newAnswerDetail.listOfAnswers = (List<ItemLocation>)StaticValues.DeepCopy<ItemLocation>(this.listOfAnswers);
            newAnswerDetail.storyboard = (List<ItemLocation>)StaticValues.DeepCopy<ItemLocation>(this.storyboard);
            newAnswerDetail.userSelected = (List<ItemLocation>)StaticValues.DeepCopy<ItemLocation>(this.userSelected);
            newAnswerDetail.FontFamily = this.FontFamily;
            newAnswerDetail.FontSize = this.FontSize;
            newAnswerDetail.ForeColor = this.ForeColor;
            newAnswerDetail.implementsBackgroundImage = this.implementsBackgroundImage;
            newAnswerDetail.MinSize = this.MinSize;
            newAnswerDetail.TimeAllowed = this.TimeAllowed;
            return newAnswerDetail;
        }
        #endregion
    }
}
