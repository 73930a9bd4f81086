/*
 * Models a matching question: a list of option locations, the pairs marked correct, and the pairs
 * the user has linked, where each pair joins two option indices regardless of order. The correct
 * list and the user list grow under the same rule: pairing an option with itself is refused, and
 * when MaxLinks is not zero it caps how many pairs may touch either option. markExam scores the
 * user pairs against the correct pairs through AnswerUtils, and the options' images are copied or
 * updated alongside the base attachments. XmlSerialize writes the settings as attributes, then the
 * user pairs, options and correct pairs as child elements, and PopulateFromXmlSerializer reads
 * that layout back; the nested MatchPair class handles one pair.
 */
using System;
using System.Collections.Generic;
using Rect = System.Drawing.Rectangle;
using System.Xml;
using utils;
using stores;
using System.Windows.Forms;
using System.Drawing;

namespace examdata.client.examProperties.answers
{
    public class Match : AnswerDetail
    {
        public const string XML_ClassTag = "Match";
        public const string XML_MaxLinksTag = "MaxLinks";

        /// <summary>
        /// Options that can be linked. MatchPair From and To values are indices into this list.
        /// </summary>
        private List<ItemLocation> answers = new List<ItemLocation>(); //store for all possible answers
        /// <summary>
        /// Pairs the question setter marked as correct. Only addCorrectAnswer applies the link
        /// limits.
        /// </summary>
        private List<MatchPair> correctAnswers = new List<MatchPair>();
        /// <summary>
        /// Pairs the student has linked. Only addUserAnswer applies the link limits, while XML
        /// loading appends without checks.
        /// </summary>
        private List<MatchPair> userSelected = new List<MatchPair>();

        public Match(IExamMassStore p_massStore)
            : base(p_massStore)
        {
            SetDefaults();
        }

        /// <summary>
        /// Zero means no per-option limit. Any other value caps how many pairs in one list may
        /// touch a given option.
        /// </summary>
        public int MaxLinks { get; set; }
        public List<ItemLocation> Answers { get { return answers; } }

        public override bool containsAttachmentID(uint idx)
        {
            if (base.containsAttachmentID(idx))
                return true;
            // An option's image counts as an attachment of this question even when the base class
            // does not hold that ID.
            foreach (ItemLocation item in answers)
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
            foreach (ItemLocation item in answers)
            {
                // UInt32.MaxValue marks an option with no image, so any other value counts as an
                // attachment.
                if (item.ImageID != UInt32.MaxValue)
                    return true;
            }
            return false;
        }

        internal override ValidateResult Validate()
        {
            // A matching question needs at least two options. Correct pairs are required only when
            // marking is not deferred.
            if (answers.Count < 2)
                return ValidateResult.MissingAnAnswer;
            if (!MarkLater && correctAnswers.Count == 0)
                return ValidateResult.MissingCorrectAnswer;
            return ValidateResult.Good;
        }

        public override void saveAttachmentToStore(IFileStore iFileStore)
        {
            base.saveAttachmentToStore(iFileStore);
            // Pushes each option image from this question's own mass store into the target store
            // under the same ID.
            foreach (Item item in answers)
            {
                if (item.ImageID != UInt32.MaxValue)
                    iFileStore.updateFile(item.ImageID, this.massStore.getFileStore().getFileByID(item.ImageID));
            }
        }

        public override void AddAttachmentToStoreAsNew(IFileStore iFileStore)
        {
            base.AddAttachmentToStoreAsNew(iFileStore);
            // Maps old image IDs to new ones so that options sharing one image get a single copy.
            // For example, if two options both use ID 7, the first clones the attachment and gets
            // a new ID, say 12, and records 7→12; the second option simply takes 12.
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
                        // Rewrites the option in place, so from now on its ImageID refers to the
                        // target store.
                        item.ImageID = newAttachment.GetID();
                    }
                }
            }
        }

        public void addAnswer(ItemLocation answer, int index)
        {
            // AnswerUtils decides where index places the new option.
            AnswerUtils.addAnswerToList<ItemLocation>(answers, answer, index);
        }

        /// <summary>
        /// Throws for an index outside 0..Count-1. Existing pairs keep their stored indices and are
        /// not renumbered here.
        /// </summary>
        public virtual void removeAnswer(int ansInd)
        {
            if (ansInd < 0 || ansInd >= answers.Count)
                throw new IndexOutOfRangeException(string.Format("answer Index must be within range 0 to {0}", answers.Count - 1));
            answers.RemoveAt(ansInd);
        }

        // --- Handle Correct Answers ---
        public List<MatchPair> CorrectAnswers { get { return this.correctAnswers; } }

        /// <summary>
        /// Adds a correct pair unless it repeats an existing pair in either order or breaks
        /// MaxLinks, and returns whether it was added. For example, with MaxLinks 2 and pairs
        /// (0,3),(0,4), adding (0,5) counts two links on option 0 at the second pair and is
        /// refused.
        /// </summary>
        public bool addCorrectAnswer(int idxLeftAnswer, int idxRightAnswer)
        {
            if (idxLeftAnswer == idxRightAnswer)
                return false; //don't allow a left hand side option to match left hand side option.

            int leftCount = 0;
            int rightCount = 0;
            for (int i = 0; i < correctAnswers.Count; i++)
            {
                if (MaxLinks == 0)
                {//if not restricted to how many links from (left or right), just check that clicked options arent already linked.
                    if(correctAnswers[i].Equals(idxLeftAnswer, idxRightAnswer))
                        return false;
                }
                else
                {//but take into account how many links are allowed for(from) each options on left or right, or indeed between, left to right.
                    // The limit is checked after each pair is examined, so the refusal happens as
                    // soon as either count reaches MaxLinks. A pair touching both options is
                    // refused outright as a repeat, e.g. adding (3,0) when (0,3) exists.
                    if(correctAnswers[i].From == idxLeftAnswer || correctAnswers[i].To == idxLeftAnswer)
                    {
                        leftCount++;
                        if(correctAnswers[i].To == idxRightAnswer || correctAnswers[i].From == idxRightAnswer)
                            return false;
                    }
                    else if(correctAnswers[i].To == idxRightAnswer || correctAnswers[i].From == idxRightAnswer)
                    {
                        rightCount++;
                    }
                    if(leftCount >= MaxLinks || rightCount >= MaxLinks)
                        return false;
                }
            }
            correctAnswers.Add(new MatchPair(idxLeftAnswer, idxRightAnswer));
            return true;
        }

        /// <summary>
        /// Removal matches in either order, so (3,0) removes a stored (0,3). A missing pair is
        /// ignored.
        /// </summary>
        public void removeCorrectAnswer(int idxLeftAnswer, int idxRightAnswer)
        {
            if (idxLeftAnswer == idxRightAnswer)
                return;
            removeAnswer(correctAnswers, idxLeftAnswer, idxRightAnswer);
        }

        /// <summary>
        /// Loading student XML appends to this list, so clear it first before reading into an
        /// object that already holds user answers.
        /// </summary>
        public void clearUserAnswers()
        {
            userSelected.Clear();
        }
        public List<MatchPair> UserAnswers { get { return userSelected; } }

        /// <summary>
        /// Same rule as addCorrectAnswer, applied to the student's pairs: self-pairs and repeats
        /// are refused, and MaxLinks, when not zero, limits the links on each option.
        /// </summary>
        public bool addUserAnswer(int left, int right)
        {
            if (left == right)
                return false;

            int leftCount = 0;
            int rightCount = 0;
            for (int i = 0; i < userSelected.Count; i++)
            {
                if (MaxLinks == 0)
                {//if not restricted to how many links from (left or right), just check that clicked options arent already linked.
                    if (userSelected[i].Equals(left, right))
                        return false;
                }
                else
                {//but take into account how many links are allowed for(from) each options on left or right, or indeed between, left to right.
                    if (userSelected[i].From == left || userSelected[i].To == left)
                    {
                        leftCount++;
                        if (userSelected[i].To == right || userSelected[i].From == right)
                            return false;
                    }
                    else if (userSelected[i].To == right || userSelected[i].From == right)
                    {
                        rightCount++;
                    }
                    if (leftCount >= MaxLinks || rightCount >= MaxLinks)
                        return false;
                }
            }
            userSelected.Add(new MatchPair(left, right));

            return true;
        }

        public void removeUserAnswer(int left, int right)
        {
            if (left == right)
                return;
            removeAnswer(userSelected, left, right);
        }

        private bool addAnswer(List<MatchPair> list, int left, int right)
        {
            if (indexOf(list, left, right) == -1)
            {
                list.Add(new MatchPair(left, right));
                return true;
            }
            return false;
        }

        private void removeAnswer(List<MatchPair> list, int left, int right)
        {
            // indexOf compares pairs regardless of order, so either orientation finds the same
            // entry.
            int index = indexOf(list, left, right);
            if (index != -1)
                list.RemoveAt(index);
        }

        /// <summary>
        /// Returns the position of the first pair joining left and right in either order, or -1 if
        /// there is none.
        /// </summary>
        private int indexOf(List<MatchPair> list, int left, int right)
        {
            for (int i = 0; i < list.Count; i++)
            {
                if (list[i].Equals(left, right))
                    return i;
            }
            return -1;
        }

        protected override int markExam()
        {
            // Deferred marking returns -2 instead of a computed score.
            if (MarkLater)
                return -2;

            return AnswerUtils.mark<MatchPair>(this.userSelected, this.correctAnswers, this.MarksPerItem);
        }

        public override int maxMarks()
        {
            // The maximum depends only on how many correct pairs there are and on MarksPerItem.
            return AnswerUtils.maxMarks(this.correctAnswers.Count, this.MarksPerItem);
        }

        public override void GenerateXmlStudent(XmlWriter writer)
        {

            // The mark attribute is left out while the question is unanswered or still needs
            // marking. Because it is an attribute, this method must run while the Match start tag
            // is open and before any child element is written.
            if (this._mark != StaticValues.MARK_UNANSWERED)
                if (this._mark != StaticValues.MARK_NEEDSMARKING)
                    writer.WriteAttributeString(Match.XML_Mark, this._mark.ToString());

            writer.WriteStartElement(Match.XML_UserTag);
            foreach (MatchPair pair in this.userSelected)
            {
                pair.XmlSerialize(writer);
            }
            writer.WriteEndElement();
        }

        /// <summary>
        /// Walks every node to the end of the reader. The mark comes from the Match element's
        /// attributes, and each MatchPair under the user element is appended to the user list.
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
                                if (reader.Name == XML_Mark)
                                    this.setMark(Convert.ToInt32(reader.Value));
                            }
                        }
                        break;
                    case XML_UserTag:
                        using (XmlReader subReader = reader.ReadSubtree())
                        {
                            while (subReader.Read())
                            {
                                if (subReader.Name == "MatchPair")
                                {
                                    MatchPair pair = new MatchPair();
                                    pair.PopulateFromXmlSerializer(subReader.ReadSubtree());
                                    this.userSelected.Add(pair);
                                }
                            }
                        }
                        break;
                    default:
                        break;
                }
                // Returns from the attribute axis to the element before the next Read.
                reader.MoveToElement();
            } while (reader.Read());
        }

        public override void XmlSerialize(XmlWriter writer)
        {
            // Settings go out as attributes first, because GenerateXmlStudent may add the mark
            // attribute and attributes cannot follow child elements.
            writer.WriteStartElement(Match.XML_ClassTag);
            writer.WriteAttributeString(Match.XML_MarkLaterTag, this._markLater.ToString());
            writer.WriteAttributeString(Match.XML_MarksPerItemTag, this._marksPerItem.ToString());
            writer.WriteAttributeString(Match.XML_TimeAllowedTag, this.TimeAllowed.ToString());
            // MinSize is written as "width,height", for example "120,40", and
            // PopulateFromXmlSerializer splits it on the comma.
            writer.WriteAttributeString(Match.XML_MinSizeTag,
                this.MinSize.Width.ToString() + "," + this.MinSize.Height.ToString());
            writer.WriteAttributeString(Match.XML_MaxLinksTag, this.MaxLinks.ToString());

            SerializeHelper.XMLSerializeColorAsAttrib(BackColor, Match.XML_BackColor, writer);
            SerializeHelper.XMLSerializeColorAsAttrib(ForeColor, Match.XML_ForeColor, writer);

            // A background value of UInt32.MaxValue means no background image, so the attribute is
            // omitted.
            if (this.background != UInt32.MaxValue)
                writer.WriteAttributeString(Match.XML_BackImgTag, this.background.ToString());

            GenerateXmlStudent(writer);

            // The options element is written only when there are options, while the correct
            // element is always written, even when it is empty.
            if (this.answers.Count > 0)
            {
                writer.WriteStartElement(Match.XML_AnsDetailTag);
                foreach (ItemLocation item in this.answers)
                {
                    item.XmlSerialize(writer);
                }
                writer.WriteEndElement();
            }

            writer.WriteStartElement(Match.XML_CorrectTag);
            foreach (MatchPair pair in this.correctAnswers)
            {
                pair.XmlSerialize(writer);
            }
            writer.WriteEndElement();

            writer.WriteEndElement(); //Match
        }

        public override void PopulateFromXmlSerializer(XmlReader reader)
        {
            // Reads the whole reader in one pass, dispatching on each node's name. Lists are
            // appended to, not replaced, so the object is expected to start empty.
            do
            {
                switch (reader.Name)
                {
                    case Match.XML_ClassTag:
                        if (reader.HasAttributes)
                        {
                            while (reader.MoveToNextAttribute())
                            {
                                switch (reader.Name)
                                {
                                    case Match.XML_MarkLaterTag: this._markLater = Convert.ToBoolean(reader.Value); break;
                                    case Match.XML_Mark: this.setMark(Convert.ToInt32(reader.Value)); break;
                                    case Match.XML_TimeAllowedTag: this.TimeAllowed = Convert.ToInt32(reader.Value); break;
                                    case Match.XML_MarksPerItemTag: this._marksPerItem = Convert.ToInt32(reader.Value); break;
                                    case Match.XML_MaxLinksTag: MaxLinks = Convert.ToInt32(reader.Value); break;
                                    case Match.XML_MinSizeTag:
                                        // Only a value with at least two comma-separated parts
                                        // sets MinSize. For example, "120,40" gives Size(120,40),
                                        // while "120" leaves the default.
                                        string[] sizes = reader.Value.Split(new char[] { ',' });
                                        if (sizes.Length > 1)
                                            this.MinSize = new Size(Convert.ToInt32(sizes[0]), Convert.ToInt32(sizes[1]));
                                        break;
                                    case Match.XML_BackImgTag: this.background = uint.Parse(reader.Value); break;
                                    case Match.XML_BackColor: this.BackColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value); break;
                                    case Match.XML_ForeColor: this.ForeColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value); break;
                                }
                            }
                        }
                        break;
                    case Match.XML_AnsDetailTag:
                        // The branch runs only on the start tag, so an end tag with the same name
                        // does not start a second read.
                        if (reader.IsStartElement())
                        {
                            using (XmlReader subReader = reader.ReadSubtree())
                            {
                                while (subReader.Read())
                                {
                                    if (subReader.Name == "ItemLocation")
                                    {
                                        ItemLocation item = new ItemLocation(this.massStore);
                                        item.PopulateFromXmlSerializer(reader);
                                        this.answers.Add(item);
                                    }
                                }
                            }
                        }
                        break;
                    case Match.XML_CorrectTag:
                        using (XmlReader subReader = reader.ReadSubtree())
                        {
                            while (subReader.Read())
                            {
                                if (subReader.Name == "MatchPair")
                                {
                                    MatchPair pair = new MatchPair();
                                    pair.PopulateFromXmlSerializer(subReader.ReadSubtree());
                                    this.correctAnswers.Add(pair);
                                }
                            }
                        }
                        break;
                    case Match.XML_UserTag:
                        using (XmlReader subReader = reader.ReadSubtree())
                        {
                            while (subReader.Read())
                            {
                                if (subReader.Name == "MatchPair")
                                {
                                    MatchPair pair = new MatchPair();
                                    pair.PopulateFromXmlSerializer(subReader.ReadSubtree());
                                    this.userSelected.Add(pair);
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
            // The lists are deep-copied so that the clone can be edited independently, while the
            // mass store is shared with the original.
            return new Match(this.massStore)
            {
                _mark = this._mark,
                _markLater = this._markLater,
                _marksPerItem = this._marksPerItem,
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
                MaxLinks = this.MaxLinks,
                TimeAllowed = this.TimeAllowed
            };
        }

        /// <summary>
        /// One link between two option indices. Equality ignores direction, so (1,2) and (2,1) are
        /// the same pair.
        /// </summary>
        public class MatchPair : ITaltetraSerializer
        {
            public const string XML_ClassTag = "MatchPair";
            public const string XML_FromTag = "MatchFrom";
            public const string XML_ToTag = "MatchTo";

            private int _From;
            private int _To;
            public int From { get { return _From; } set { _From = value; } }
            public int To { get { return _To; } set { _To = value; } }

            internal MatchPair() { }
            internal MatchPair(int from, int to)
            {
                _From = from;
                _To = to;
            }

            /// <summary>
            /// True when left and right match From and To in either order. All the add, remove and
            /// lookup methods of Match rely on this.
            /// </summary>
            public bool Equals(int left, int right)
            {
                if ((left == _From && right == _To) || (right == _From && left == _To))
                    return true;
                return false;
            }

            public override bool Equals(object obj)
            {
                if (obj is MatchPair)
                {
                    MatchPair pair = (MatchPair)obj;
                    if ((pair._From == _From && pair._To == _To) || (pair._From == _To && pair._To == _From))
                        return true;
                }
                return false;
            }

            public override int GetHashCode()
            {
                return base.GetHashCode();
            }

            public override string ToString()
            {
                // Gives text such as "1-2", in stored From-To order.
                return _From + "-" + _To;
            }

            public void XmlSerialize(XmlWriter writer)
            {
                writer.WriteStartElement(XML_ClassTag);
                writer.WriteAttributeString(XML_FromTag, _From.ToString());
                writer.WriteAttributeString(XML_ToTag, _To.ToString());
                writer.WriteEndElement();
            }

            public void PopulateFromXmlSerializer(XmlReader reader)
            {
                // Reads every node in the subtree it is given. Any MatchFrom or MatchTo attribute
                // found sets the field, and a later one overwrites an earlier one.
                while (reader.Read())
                {
                    if (reader.HasAttributes)
                    {
                        while (reader.MoveToNextAttribute())
                        {
                            switch (reader.Name)
                            {
                                case XML_FromTag: _From = Convert.ToInt32(reader.Value); break;
                                case XML_ToTag: _To = Convert.ToInt32(reader.Value); break;
                            }
                        }
                    }
                }
            }

            internal object Clone()
            {
                return new MatchPair() { _From = _From, _To = _To };
            }
        }
    }
}
