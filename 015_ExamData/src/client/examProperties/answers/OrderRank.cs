/*
 * Ordering question: answers holds the Item entries, correctAnswers holds the right sequence as
 * indices into answers, and userSelected holds the student's sequence in the same form. The
 * editing methods insert, move or swap indices in either list, and markExam compares the two lists
 * slot by slot, scoring with the MarksPerItem rule. XmlSerialize writes the whole definition as
 * one element whose attributes include the student state from GenerateXmlStudent, with the items
 * as child elements; PopulateFromXmlSerializer and PopulateFromXmlStudent read those attributes
 * back. Item images are tracked by ImageID, where uint.MaxValue means no image, and are written
 * into another file store by the two attachment methods.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text;
using System.Xml;
using examdata.client.examProperties.answers;
using utils;
using static examdata.client.examProperties.answers.AnswerUtils;

namespace examdata.client.examProperties.answers
{
    public class OrderRank : GeneralAnswer
    {

        public const string XML_ClassTag = "OrderRank";
        public const string XML_RandomTag = "Randomize";

        //fields
        bool _randomizeAtStart = false;

        public OrderRank(stores.IExamMassStore p_massStore) : base(p_massStore)
        {
            // Defaults are applied before callers or Clone's object initializer set any values.
            SetDefaults();
        }

        public bool RandomizeAtStart { get { return _randomizeAtStart; } set { _randomizeAtStart = value; } }

        public override bool containsAttachmentID(uint idx)
        {
            // An ID counts if the base answer uses it or if any item's image has that ID.
            if (base.containsAttachmentID(idx))
                return true;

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
                // uint.MaxValue marks an item without an image.
                if (item.ImageID != uint.MaxValue)
                    return true;
            }

            return false;
        }

        internal override ValidateResult Validate()
        {
            // An ordering needs at least two items and a non-empty correct order; the item count
            // is checked first, so a fully empty question reports MissingAnAnswer.
            if (answers.Count < 2)
                return ValidateResult.MissingAnAnswer;
            if (correctAnswers.Count == 0)
                return ValidateResult.MissingCorrectAnswer;
            return ValidateResult.Good;
        }

        public void RandomizeUser()
        {
            if (RandomizeAtStart)
            {
                RandomizeOrder(userSelected);
                // Clearing the flag after shuffling means later calls, and the Randomize attribute
                // saved by GenerateXmlStudent, never reshuffle an order the student has already
                // started.
                RandomizeAtStart = false;
            }
        }

        public void addCorrectAnswer(int ansIndex)
        {
            // Passing Count appends a new index or moves an existing one to the end: for [5,7,9],
            // adding 5 removes it and reinserts it at Count-1, giving [7,9,5].
            addCorrectAnswer(ansIndex, correctAnswers.Count);
        }

        public void addCorrectAnswer(int ansIndex, int position)
        {
            // Each index appears at most once, because an existing entry is moved rather than
            // added again.
            int currIndex = correctAnswers.IndexOf(ansIndex);
            if (currIndex == -1)
            {
                // A position beyond Count makes List.Insert throw ArgumentOutOfRangeException.
                correctAnswers.Insert(position, ansIndex);
            }
            else
            {
                if (currIndex != position)
                {
                    correctAnswers.RemoveAt(currIndex);
                    // Removing an earlier entry shifts later slots down by one, so the target is
                    // adjusted. Example: for [5,7,9], adding 5 at position 2 removes it to give
                    // [7,9], position becomes 1, and the result is [7,5,9].
                    if (currIndex < position)
                        --position;
                    correctAnswers.Insert(position, ansIndex);
                }
            }
        }

        public int[] getUserFullArray()
        {
            // ToArray returns a copy, so changing the array does not change userSelected.
            return userSelected.ToArray();
        }

        public void setUserArray(int[] arr)
        {
            userSelected.Clear();
            userSelected.AddRange(arr);
        }

        public int[] getCorrFullArray()
        {
            return correctAnswers.ToArray();
        }

        public void setCorrArray(int[] arr)
        {
            correctAnswers.Clear();
            correctAnswers.AddRange(arr);
        }

        protected override int markExam()
        {
            // Answers flagged MarkLater go to manual marking before any scoring is done.
            if (MarkLater)
                return StaticValues.MARK_NEEDSMARKING;

            //if no answer recorded, dont mark, thus not sucessful
            if (userSelected.Count == 0)
            {
                return StaticValues.MARK_UNANSWERED;
            }
            // A partial or too long ordering cannot be compared slot by slot, so it is left for
            // manual marking.
            if (userSelected.Count != correctAnswers.Count) return StaticValues.MARK_NEEDSMARKING;

            // Only exact positions score. Example: correct [2,0,1] and student [2,1,0] give one
            // match, so MarksPerItem 3 gives 3 and ALLNEEDED gives 0.
            int successfulTurns = 0;
            //for each answer set user chose, check if each is correct
            //if correct, increase success
            for (int i = 0; i < userSelected.Count; i++)
            {
                if (userSelected[i] == correctAnswers[i])
                {
                    successfulTurns += 1;
                }
            }

            if (MarksPerItem == StaticValues.MARKSPERITEM_ALLNEEDED) //use normal mark methodology
            {
                if (successfulTurns == correctAnswers.Count)
                    return 1;
                else
                    return 0;
            }
            else //use mark per item methodology
            {
                return successfulTurns * MarksPerItem;
            }

        }

        public void addUserAnswer(int ansIndex, int position)
        {
            int currIndex = userSelected.IndexOf(ansIndex);
            if (currIndex == -1)
            {
                userSelected.Insert(position, ansIndex);
            }
            else
            {
                if (currIndex != position)
                {
                    userSelected.RemoveAt(currIndex);
                    if (currIndex < position)
                        --position;
                    userSelected.Insert(position, ansIndex);
                }
            }
        }

        public void swapUserAnswers(int indexFrom, int indexTo)
        {
            GeneralAnswer.swap(userSelected, indexFrom, indexTo);
        }

        public void swapCorrectAnswers(int idx1, int idx2)
        {
            // Indices outside correctAnswers make the list indexer throw
            // ArgumentOutOfRangeException.
            int tmp = correctAnswers[idx2];
            correctAnswers[idx2] = correctAnswers[idx1];
            correctAnswers[idx1] = tmp;
        }

        public override void PopulateFromXmlSerializer(XmlReader reader)
        {
            // The do-while handles the current node before the first Read, so the reader may
            // already sit on the OrderRank element or before it.
            do
            {
                string name = reader.Name;
                switch (name)
                {
                    case XML_ClassTag:
                        if (!reader.HasAttributes) break;
                        // Attributes are read in any order, and names not listed are ignored.
                        while (reader.MoveToNextAttribute())
                        {
                            switch (reader.Name)
                            {
                                case XML_MarkLaterTag:
                                    // Convert.ToBoolean accepts the "True"/"False" text that
                                    // bool.ToString writes in XmlSerialize.
                                    _markLater = Convert.ToBoolean(reader.Value);
                                    break;
                                case XML_TimeAllowedTag:
                                    this.TimeAllowed = Convert.ToInt32(reader.Value);
                                    break;

                                case XML_Mark:
                                    this.setMark(Convert.ToInt32(reader.Value));
                                    break;
                                case XML_MarksPerItemTag:
                                    _marksPerItem = Convert.ToInt32(reader.Value);
                                    break;
                                case XML_BackImgTag:
                                    this.background = uint.Parse(reader.Value);
                                    break;
                                case XML_CorrectTag:
                                    // Correct and user indices are appended to any that are
                                    // already there, so loading into an instance that already
                                    // holds indices adds to them.
                                    if (reader.Value.Length > 0)
                                    {
                                        this.correctAnswers.AddRange(SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                    }
                                    break;

                                case XML_MinSizeTag:
                                    {
                                        string[] arr = reader.Value.Split(',');
                                        // A MinSize value without a comma leaves the current size
                                        // unchanged.
                                        if (arr.Length > 1)
                                        {
                                            this.MinSize = new Size(Convert.ToInt32(arr[0]), Convert.ToInt32(arr[1]));
                                        }
                                    }
                                    break;
                                case XML_UserTag:
                                    if (reader.Value.Length > 0)
                                    {
                                        this.userSelected.AddRange(SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                    }
                                    break;
                                case XML_RandomTag:
                                    this._randomizeAtStart = Convert.ToBoolean(reader.Value);
                                    break;
                                case XML_BackColor:
                                    this.BackColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                    break;
                                case XML_ForeColor:
                                    this.ForeColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                    break;
                            }
                        }
                        // Moves the reader from the last attribute back to the element so that the
                        // following Read moves on to the next node.
                        reader.MoveToElement();
                        break;
                    case XML_AnswersTag:
                        // Items are appended in document order, which keeps the indices in the
                        // Correct and User attributes pointing at the right items.
                        using (XmlReader subReader = reader.ReadSubtree())
                        {
                            while (subReader.Read())
                            {
                                if (subReader.Name == "Item")
                                {
                                    Item tmp = new Item(massStore);
                                    tmp.PopulateFromXmlSerializer(reader);
                                    this.answers.Add(tmp);
                                }
                            }
                        }
                        break;

                }


            } while (reader.Read());
        }

        public override void PopulateFromXmlStudent(XmlReader reader)
        {
            do
            {
                // Only student state is read here, and elements with any other name, such as the
                // Ans wrapper from generateXMLStrForStudent, are passed over.
                if (reader.Name == XML_ClassTag)
                {
                    if (reader.HasAttributes)
                    {
                        while (reader.MoveToNextAttribute())
                        {
                            switch (reader.Name)
                            {
                                case XML_RandomTag:
                                    this._randomizeAtStart = Convert.ToBoolean(reader.Value);
                                    break;
                                case XML_Mark:
                                    this.setMark(Convert.ToInt32(reader.Value));
                                    break;
                                case XML_UserTag:
                                    // An empty User attribute keeps the existing order, while a
                                    // non-empty one replaces it entirely.
                                    if (reader.Value.Length > 0)
                                    {
                                        this.userSelected.Clear();
                                        this.userSelected.AddRange(SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                    }
                                    break;
                            }
                        }
                        reader.MoveToElement();
                    }
                }
            } while (reader.Read());
        }

        public override void GenerateXmlStudent(XmlWriter writer)
        {
            // The sentinel marks for unanswered and needs-marking are not written, so only real
            // marks are saved.
            if (_mark != StaticValues.MARK_UNANSWERED && _mark != StaticValues.MARK_NEEDSMARKING)
            {
                writer.WriteAttributeString(XML_Mark, _mark.ToString());
            }

            // Saved so that a reload knows whether the student's order still needs shuffling.
            writer.WriteAttributeString(XML_RandomTag, _randomizeAtStart.ToString());

            if (userSelected.Count > 0)
            {
                // Writes the indices comma-separated, so [2,0,1] becomes "2,0,1"; an empty order
                // leaves the attribute out.
                StringBuilder sb = new StringBuilder();
                foreach (int i in userSelected)
                {
                    if (sb.Length > 0)
                    {
                        sb.Append(',');
                    }
                    sb.Append(i);
                }
                writer.WriteAttributeString(XML_UserTag, sb.ToString());
            }
        }

        public override void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);

            writer.WriteAttributeString(XML_MarkLaterTag, _markLater.ToString());
            writer.WriteAttributeString(XML_MarksPerItemTag, _marksPerItem.ToString());
            writer.WriteAttributeString(XML_TimeAllowedTag, TimeAllowed.ToString());
            writer.WriteAttributeString(XML_MinSizeTag, MinSize.Width.ToString() + "," + MinSize.Height.ToString());
            SerializeHelper.XMLSerializeColorAsAttrib(BackColor, XML_BackColor, writer);
            SerializeHelper.XMLSerializeColorAsAttrib(ForeColor, XML_ForeColor, writer);

            if (correctAnswers.Count > 0)
            {
                StringBuilder sb = new StringBuilder();
                foreach (int i in correctAnswers)
                {
                    if (sb.Length > 0)
                    {
                        sb.Append(',');
                    }
                    sb.Append(i);
                }
                writer.WriteAttributeString(XML_CorrectTag, sb.ToString());
            }

            // A background of uint.MaxValue means no background image, so the attribute is left
            // out.
            if (background != uint.MaxValue)
            {
                writer.WriteAttributeString(XML_BackImgTag, background.ToString());
            }

            // Attributes must come before child content, so the student attributes are added here,
            // before the Answers element is opened.
            GenerateXmlStudent(writer);

            if (this.answers.Count > 0)
            {
                writer.WriteStartElement(XML_AnswersTag);
                foreach (Item i in answers)
                {
                    i.XmlSerialize(writer);
                }
                writer.WriteEndElement();
            }

            writer.WriteEndElement();

        }

        public override void saveAttachmentToStore(stores.IFileStore iFileStore)
        {
            // Writes each item image into the target store under its current ID, taking the data
            // from this answer's own mass store.
            base.saveAttachmentToStore(iFileStore);
            foreach (Item item in answers)
            {
                if (item.ImageID != uint.MaxValue)
                    iFileStore.updateFile(item.ImageID, massStore.getFileStore().getFileByID(item.ImageID));
            }
        }

        public override void AddAttachmentToStoreAsNew(stores.IFileStore iFileStore)
        {
            base.AddAttachmentToStoreAsNew(iFileStore);

            // Maps old image IDs to the IDs the target store assigns, so items sharing one image
            // get one new copy. Example: for two items with ImageID 7, the first clones it and
            // gets, say, 12, and the second is set to 12 from the map.
            Dictionary<uint, uint> idSwaps = new Dictionary<uint, uint>();

            foreach (Item item in answers)
            {
                if (item.ImageID != uint.MaxValue)
                {
                    if (idSwaps.ContainsKey(item.ImageID))
                        item.ImageID = idSwaps[item.ImageID];
                    else
                    {

                        AttachmentItem att = (massStore.getFileStore().getFileByID(item.ImageID));
                        // The clone is added so the target store holds its own attachment, and the
                        // returned item's ID replaces the item's ImageID in place.
                        AttachmentItem newAtt = (iFileStore.addFile(att.Clone()));
                        idSwaps.Add(item.ImageID, newAtt.GetID());
                        item.ImageID = newAtt.GetID();
                    }
                }
            }
        }

        public override Object Clone()
        {
            // The initializer runs after the constructor's SetDefaults, so the copied values win;
            // massStore is shared with the original, while the three lists go through
            // StaticValues.DeepCopy.
            return new OrderRank(massStore)
            {
                _mark = this._mark,
                _markLater = this._markLater,
                _marksPerItem = this._marksPerItem,
                _randomizeAtStart = this._randomizeAtStart,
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
                TimeAllowed = this.TimeAllowed,
            };
        }
    }
}
