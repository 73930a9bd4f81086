/*
 * Models a question of text segments with drop-down lists between them, where the user picks one
 * entry per list and each pick is compared with that list's correct index. stringArray holds the
 * segments, listOfAnswers the lists, and userAnswers one pick per list, kept in step with
 * listOfAnswers by every method that adds or removes a list. An entry built from a null list marks
 * a line break and is not scored. XmlSerialize writes the joined text, the correct indexes, the
 * picks and each list; PopulateFromXmlSerializer reads them back and applies the correct indexes
 * once all lists exist.
 */
using examdata.client.examProperties.answers;
using stores;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using utils;

namespace examdata.client.examProperties.answers
{
    [Serializable]
    public class DropDown : AnswerDetail
    {
        /// <summary>
        /// XML_ClassTag is the element matched by both loaders; XML_StringTag names the attribute
        /// that carries the joined text segments.
        /// </summary>
        public const String XML_ClassTag = "DropDown";
        public const String XML_StringTag = "FormatString";

        /// <summary>
        /// One drop-down list: its entries, the index of the correct entry (-1 when none is set)
        /// and a flag marking it as a line break instead of a list.
        /// </summary>
        internal class DropDownItems : ITaltetraSerializer
        {
            public const String XML_ClassTag = "DropDownItems";
            public const String XML_ItemsTag = "Items";
            public const String XML_NewlineTag = "NewLine";

            private List<String> items = new List<string>();
            private Int32 _correctAns = -1;
            /// <summary>
            /// Set when the entry was built from null and saved as the NewLine attribute;
            /// countScorableItems excludes such entries.
            /// </summary>
            private bool isNullItem = false;
            public bool IsNull
            {
                get { return isNullItem; }
            }

            public int correctAnswer { get { return _correctAns; } }

            public DropDownItems()
            {
            }

            /// <summary>
            /// A null answers list makes this a line-break entry with an empty item list; a
            /// non-null list object is stored as passed.
            /// </summary>
            public DropDownItems(List<string> answers, int corrIndex)
            {
                if (answers != null)
                    items = answers;
                else
                    isNullItem = true;
                _correctAns = corrIndex;
            }

            #region ITaltetraSerializer Members

            public void addItem(String item)
            {
                items.Add(item);
            }

            /// <summary>
            /// Removes one entry and keeps _correctAns on the same entry where it can: removing the
            /// correct entry resets it to 0, and removing an earlier one shifts it down, e.g.
            /// correct 3 with index 1 removed becomes 2; an index of -1 is ignored.
            /// </summary>
            public void removeItem(int index)
            {
                if (index != -1)
                {
                    if (_correctAns == index)
                        _correctAns = 0;
                    else if (_correctAns > index)
                        _correctAns--;
                    items.RemoveAt(index);
                }
            }

            public string getItem(int index)
            {
                return items[index];
            }

            public List<string> getAllItems()
            {
                return items;
            }

            public bool Contains(string item)
            {
                return items.Contains(item);
            }

            /// <summary>
            /// Each entry gets a leading space, and the entries are joined by the U+001E
            /// record-separator character before Base64 encoding, so a and b become space-a,
            /// U+001E, space-b. The reader strips that leading space, so an empty entry still
            /// round-trips. With no entries the Items attribute is left out.
            /// </summary>
            public void XmlSerialize(XmlWriter writer)
            {
                writer.WriteStartElement(XML_ClassTag);
                writer.WriteAttributeString(XML_NewlineTag, isNullItem.ToString());
                if (items.Count > 0)
                {
                    StringBuilder sb = new StringBuilder();
                    for (int i = 0; i < items.Count; i++)
                    {
                        if (i > 0) sb.Append('\u001E');
                        sb.Append(" " + items[i]);
                    }
                    writer.WriteAttributeString(XML_ItemsTag, SerializeHelper.StrToBase64Str(sb.ToString()));
                
                }
                writer.WriteEndElement();
            }

            /// <summary>
            /// Acts only when positioned on a DropDownItems element that has attributes; it clears
            /// the entries, then refills them by decoding, splitting on U+001E and dropping the
            /// first character of each piece. _correctAns is not read here; the owner sets it
            /// afterwards.
            /// </summary>
            public void PopulateFromXmlSerializer(XmlReader reader)
            {
                if (reader.Name == XML_ClassTag)
                    if (reader.HasAttributes)
                    {
                        items.Clear();
                        while (reader.MoveToNextAttribute())
                        {
                            switch (reader.Name)
                            {
                                case XML_ItemsTag:
                                    if (!String.IsNullOrEmpty(reader.Value))
                                    {
                                        string[] IDs = SerializeHelper.Base64StrToString(reader.Value).Split('\u001E');
                                        for (int i = 0; i < IDs.Length; i++)
                                        {
                                            string item = IDs[i];
                                            items.Add(item.Substring(1));
                                        }
                                    }
                                    break;
                                case XML_NewlineTag:
                                    if (!String.IsNullOrEmpty(reader.Value))
                                        isNullItem = Convert.ToBoolean(reader.Value);
                                    break;
                            }
                        }
                    }
            }

            #endregion

            internal int getNumOfItems()
            {
                return items.Count;
            }

            internal bool hasCorrectAnswer()
            {
                return _correctAns != -1;
            }

            /// <summary>
            /// Rejects an index outside 0 to count-1 and returns false, keeping the previous
            /// correct index; a line-break entry with no items therefore rejects every index.
            /// </summary>
            internal bool setCorrectAnswer(int iAnswerIndex)
            {
                if (iAnswerIndex < 0 || items.Count <= iAnswerIndex)
                    return false;
                _correctAns = iAnswerIndex;
                return true;
            }

            /// <returns><see cref="String"/> answer or null</returns>
            internal string getCorrectAnswer()
            {
                // Returns null both when no correct index is set (-1) and when the index points
                // past the current entries.
                if (this._correctAns < 0 || this._correctAns >= items.Count)
                    return null;
                return this.items[this._correctAns];
            }

            /// <summary>
            /// Copies the flag and the correct index, and passes the entries through
            /// StaticValues.DeepCopy.
            /// </summary>
            internal object Clone()
            {
                return new DropDownItems()
                {
                    isNullItem = this.isNullItem,
                    items = (List<string>)StaticValues.DeepCopy<string>(this.items),
                    _correctAns = this._correctAns
                };
            }
        }

        /// <summary>
        /// One entry per list or line break, in display order; userAnswers holds the user's pick at
        /// the same position, with -1 meaning none.
        /// </summary>
        private List<DropDownItems> listOfAnswers = new List<DropDownItems>();
	    private List<Int32> userAnswers = new List<int>();
        /// <summary>
        /// Text segments around the lists; construction starts the list with a single empty
        /// segment, so index 0 exists for UpdateString and XmlSerialize.
        /// </summary>
        private List<String> stringArray = new List<String>() { String.Empty };

        public DropDown(IExamMassStore p_massStore)
            : base(p_massStore)
        {
            SetDefaults();
        }

        public string[] Strings { get { return stringArray.ToArray(); } }

        /// <summary>
        /// Clamps index into the existing range and overwrites that segment, e.g. with 2 segments
        /// index 9 overwrites segment 1; it never adds a segment.
        /// </summary>
        public void UpdateString(String strValue, int index)
        {
            if (index < 0)
                index = 0;
            else if (index > stringArray.Count - 1)
                index = stringArray.Count - 1;

            stringArray[index] = strValue;
        }

        /// <summary>
        /// Clamps index to the range 0 to count, so any index beyond the last segment appends, e.g.
        /// with 2 segments index 5 inserts at 2.
        /// </summary>
        public void insertString(String strValue, int index)
        {
            if (index < 0)
                index = 0;
            if (index > stringArray.Count - 1)
                index = stringArray.Count;

            stringArray.Insert(index, strValue);
        }

        public void removeString(int index)
        {
            if (index < 0 || index > stringArray.Count - 1)
                throw new IndexOutOfRangeException(string.Format("index={0} should be between 0 and {1}",index,stringArray.Count-1));
            stringArray.RemoveAt(index);
        }

        /// <summary>
        /// Inserts a line-break entry and a -1 user pick at the same position to keep the two lists
        /// aligned; index is not clamped, so List.Insert throws when it is out of range.
        /// </summary>
        public void addNewLine(int index)
        {
            listOfAnswers.Insert(index, new DropDownItems(null, -1));
            userAnswers.Insert(index, -1);
        }

        /// <summary>
        /// True for a null entry or one flagged IsNull; an index outside the list gives false
        /// rather than throwing.
        /// </summary>
        public bool isNewLine(int i)
        {
            if (listOfAnswers.Count > i && i > -1)
            {
                if (listOfAnswers[i] == null)
                    return true;
                else if (listOfAnswers[i].IsNull)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Only line-break entries are removed. For one at position line, the entry and its user
        /// pick are removed, and the text segments at line and line + 1 are joined with a space and
        /// trimmed, e.g. Hello and world become Hello world.
        /// </summary>
        public void removeLine(int line)
        {
            if (!isNewLine(line))
                return;
            userAnswers.RemoveAt(line);
            listOfAnswers.RemoveAt(line);
            // merge the strings
            stringArray[line] = (stringArray[line] + " " + stringArray[line + 1]).Trim();
            stringArray.RemoveAt(line + 1);
        }

        /// <summary>
        /// True if any non-null list has an entry equal to answer.
        /// </summary>
        public bool Contains(string answer)
        {
            foreach (DropDownItems tmp in listOfAnswers)
                if (tmp != null && tmp.Contains(answer))
                    return true;
            return false;
        }

        public int getCorrectAnswerIndex(int index)
        {
            return listOfAnswers[index].correctAnswer;
        }

        public string getCorrectAnswer(int index)
        {
            return listOfAnswers[index].getCorrectAnswer();
        }

        public int getUserAnswerIndex(int index)
        {
            return userAnswers[index];
        }

        /// <summary>
        /// Both accessors throw for an out-of-range or null entry; the list returned here is the
        /// entry's own list object, so changes made to it change the question.
        /// </summary>
        public List<string> getAnswerList(int index)
        {
            if (index < 0 || index > listOfAnswers.Count - 1)
                throw new IndexOutOfRangeException(index + " out of range max=" + (listOfAnswers.Count - 1));
            if (listOfAnswers[index] == null)
                throw new Exception("should never be accessing null item index=" + index);
            return listOfAnswers[index].getAllItems();
        }

        public int getAnswerListSize(int index)
        {
            if (index < 0 || index > listOfAnswers.Count - 1)
                throw new IndexOutOfRangeException(index + " out of range max=" + (listOfAnswers.Count - 1));
            if (listOfAnswers[index] == null)
                throw new Exception("should never be accessing null item index=" + index);
            return listOfAnswers[index].getNumOfItems();
        }

        /// <summary>
        /// The result starts as MissingAnAnswer and becomes Good only once a real list is seen, so
        /// a question made only of line breaks fails; a real list with no entries, or one without a
        /// correct index when marking is not deferred, fails at once.
        /// </summary>
        internal override ValidateResult Validate()
        {
            if (listOfAnswers.Count < 1)
                return ValidateResult.MissingAnAnswer;
            ValidateResult validateResult = ValidateResult.MissingAnAnswer;
            // need at least 1 null item and one that is good.
            for (Int32 i = 0; i < listOfAnswers.Count; i++)
            {
                DropDownItems ddi = listOfAnswers[i];
                if (!ddi.IsNull)
                {
                    validateResult = ValidateResult.Good;
                    if (ddi.getNumOfItems() < 1)
                        return ValidateResult.MissingAnAnswer;
                    if (!MarkLater && !ddi.hasCorrectAnswer())
                        return ValidateResult.MissingCorrectAnswer;
                }
            }
            return validateResult;
        }

        public int getNumOfLists()
        {
            return listOfAnswers.Count;
        }

        public void addListCombo(List<string> answers)
        {
            addListCombo(answers, this.listOfAnswers.Count);
        }

        /// <summary>
        /// Clamps index to the range 0 to count and inserts the list with correct index 0 and a -1
        /// user pick, so both lists stay aligned.
        /// </summary>
        public void addListCombo(List<string> answers, int index)
        {
            if (index < 0)
                index = 0;
            else if (index > this.listOfAnswers.Count)
                index = listOfAnswers.Count;
            // insert adds at the pos specified.
            listOfAnswers.Insert(index, new DropDownItems(answers, 0));
            userAnswers.Insert(index, -1);
        }

        /// <summary>
        /// Throws instead of clamping; the entry is appended at the end of that list.
        /// </summary>
        public void addAnswerToCombo(string answer, int index)
        {
            if (index < 0 || index > listOfAnswers.Count - 1)
                throw new IndexOutOfRangeException(index + " out of range max=" + (listOfAnswers.Count - 1) + ", use addList(List<string>,int) to add a list, then add changes to the answers.");
            if (listOfAnswers[index] == null)
                throw new Exception("should never be accessing null item index=" + index);
            listOfAnswers[index].addItem(answer);
        }

        /// <summary>
        /// Removes the list and its user pick together so that positions stay matched.
        /// </summary>
        public void removeList(Int32 index)
        {
            if (index < 0 || index > listOfAnswers.Count)
                throw new IndexOutOfRangeException();
            listOfAnswers.RemoveAt(index);
            userAnswers.RemoveAt(index);
        }

        /// <summary>
        /// Clamps the list index and throws for a null entry. It returns false without removing
        /// anything when the list has fewer than two entries, so a list never drops to empty here;
        /// answer is the entry position passed to removeItem.
        /// </summary>
        public bool removeAnswerFromSpecifiedCombo(Int32 answer, Int32 index)
        {
            if (index < 0)
                index = 0;
            else if (index > listOfAnswers.Count - 1)
                index = listOfAnswers.Count - 1;

            if (listOfAnswers[index] == null)
                throw new Exception("should never be accessing null item index=" + index);
            if (listOfAnswers[index].getNumOfItems() < 2)
                return false;
            listOfAnswers[index].removeItem(answer);
            return true;
        }

        /// <summary>
        /// Adds attributes to the open class element, so it must be called before any child is
        /// started; the user picks are written as one delimited list, -1 values included.
        /// </summary>
        public override void GenerateXmlStudent(System.Xml.XmlWriter writer)
        {
            if (_mark != StaticValues.MARK_UNANSWERED && _mark != StaticValues.MARK_NEEDSMARKING)
                writer.WriteAttributeString(XML_Mark, _mark.ToString());
            writer.WriteAttributeString(XML_UserTag, SerializeHelper.getDelimitedStringFromIntList(userAnswers));
        }

        /// <summary>
        /// Reads the mark and the user picks from the class element's attributes, replacing
        /// userAnswers, and ignores all other nodes.
        /// </summary>
        public override void PopulateFromXmlStudent(System.Xml.XmlReader reader)
        {
            // if we find none of the next states we'll end up exiting the loop 

            do
            {
                if (reader.Name == XML_ClassTag)
                    if (reader.HasAttributes)
                        while (reader.MoveToNextAttribute())
                            switch (reader.Name)
                            {
                                case XML_Mark:
                                    setMark(Convert.ToInt32(reader.Value));
                                    break;
                                case XML_UserTag:
                                    userAnswers = SerializeHelper.getIntListFromDelimitedString(reader.Value);
                                    break;
                            }
                reader.MoveToElement();
            } while (reader.Read());
        }

        /// <summary>
        /// Every attribute goes on the class element before the Answers child, which is why
        /// GenerateXmlStudent is called just before that child is opened.
        /// </summary>
        public override void XmlSerialize(XmlWriter writer)
        {
            //naming convention is this is the container tag for the corresponding class
            writer.WriteStartElement(XML_ClassTag);
            writer.WriteAttributeString(XML_MarkLaterTag, _markLater.ToString());
            writer.WriteAttributeString(XML_MarksPerItemTag, _marksPerItem.ToString());
            writer.WriteAttributeString(XML_TimeAllowedTag, TimeAllowed.ToString());
            writer.WriteAttributeString(XML_MinSizeTag, MinSize.Width.ToString() + "," + MinSize.Height.ToString());

            SerializeHelper.XMLSerializeColorAsAttrib(BackColor, XML_BackColor, writer);
            SerializeHelper.XMLSerializeColorAsAttrib(ForeColor, XML_ForeColor, writer);
            if ((UInt32)this.background != UInt32.MaxValue)
                writer.WriteAttributeString(XML_BackImgTag, this.background.ToString());

            // The segments are joined with StaticValues.DropDown_TOKEN, which the loader splits on
            // again.
            StringBuilder data = new StringBuilder(stringArray[0]);
            for (int i = 1; i < stringArray.Count; i++)
            {
                data.Append(StaticValues.DropDown_TOKEN);
                data.Append(stringArray[i]);
            }
            SerializeHelper.XmlEncodeThenSerializeStringToAttrib(XML_StringTag, data.ToString(), writer);
            // The correct indexes of non-null entries are joined with commas, line breaks included
            // with their -1, e.g. a list correct at 2, then a line break, then a list correct at 1
            // give 2,-1,1.
            StringBuilder correctAnswers = new StringBuilder();
            foreach (DropDownItems ddi in listOfAnswers)
                if (ddi != null)
                {
                    if (correctAnswers.Length > 0)
                        correctAnswers.Append(',');
                    correctAnswers.AppendFormat("{0}", ddi.correctAnswer);
                }

            writer.WriteAttributeString(XML_CorrectTag, correctAnswers.ToString());
            this.GenerateXmlStudent(writer);      // user attempt

            // answers
            writer.WriteStartElement(XML_AnswersTag);
            foreach (DropDownItems ddi in this.listOfAnswers)
                ddi.XmlSerialize(writer);
            writer.WriteEndElement();

            writer.WriteEndElement();
        }

        /// <summary>
        /// Loops over every node: the class element's attributes fill in the settings, text
        /// segments and user picks, and the Answers subtree rebuilds listOfAnswers from each
        /// DropDownItems element.
        /// </summary>
        public override void PopulateFromXmlSerializer(XmlReader reader)
        {
            // if we find none of the next states we'll end up exiting the loop 
            List<int> correctIndexes = null;

            do
            {
                switch (reader.Name)
                {
                    case XML_AnswersTag:
                        using (XmlReader rsp = reader.ReadSubtree())
                        {
                            listOfAnswers.Clear();
                            while (rsp.Read())
                            {
                                if (rsp.Name == "DropDownItems")
                                {
                                    DropDownItems ddi = new DropDownItems();
                                    ddi.PopulateFromXmlSerializer(reader);

                                    listOfAnswers.Add(ddi);
                                }
                            }
                        }
                        break;

                    // main tag, this should have its attributes parsed here..
                    case XML_ClassTag:
                        if (!reader.HasAttributes)
                            break;

                        while (reader.MoveToNextAttribute())
                        {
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
                                case XML_BackImgTag:
                                    this.background = UInt32.Parse(reader.Value);
                                    break;
                                case XML_CorrectTag:
                                    correctIndexes = SerializeHelper.XMLDeserializeIntArray(reader.Value);
                                    break;
                                case XML_MinSizeTag:
                                    string[] sizeValues = reader.Value.Split(new char[] { ',' });

                                    if (sizeValues.Length > 1)
                                        MinSize = new System.Drawing.Size(Convert.ToInt32(sizeValues[0]), Convert.ToInt32(sizeValues[1]));
                                    break;
                                // The token is passed to Regex.Split, so it is read as a
                                // regular-expression pattern rather than as literal text.
                                case XML_StringTag:
                                    string data = SerializeHelper.Base64StrToString(reader.Value);
                                    stringArray.Clear();
                                    stringArray.AddRange(Regex.Split(data, StaticValues.DropDown_TOKEN));
                                    break;
                                case XML_BackColor:
                                    BackColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                    break;
                                case XML_ForeColor:
                                    ForeColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                    break;
                                case XML_UserTag:
                                    userAnswers = SerializeHelper.getIntListFromDelimitedString(reader.Value);
                                    break;
                            }
                        }
                        reader.MoveToElement();
                        break;
                }

            } while (reader.Read());
            // The correct indexes come from an attribute of the class element, which is read
            // before the Answers child, so they are applied only after the loop, when the lists
            // exist. Each non-null entry takes the next index in order, and setCorrectAnswer
            // rejects values such as -1 for line breaks, leaving those entries unchanged.
            if (correctIndexes != null && correctIndexes.Count > 0)
            {
                // set the default answers
                Int32 count = 0;
                foreach (DropDownItems tmp in listOfAnswers)
                    if (tmp != null)
                        tmp.setCorrectAnswer(correctIndexes[count++]);
            }
        }
        /// <summary>
        /// Set the answer as be the correct one
        /// </summary>
        /// <param name="iAnswerIndex">which of the items in the list</param>
        /// <param name="iComboIndex">index of the combo to use(this is because the number of combos are not fixed</param>
        public bool setCorrectAnswer(Int32 iAnswerIndex, Int32 iComboIndex)
        {
            // A negative list index is treated as 0, but one past the end throws; the result is
            // false for a null entry or for an entry index outside that list.
            if (iComboIndex < 0)
                iComboIndex = 0;
            else if (iComboIndex > listOfAnswers.Count - 1)
                throw new IndexOutOfRangeException();

            return listOfAnswers[iComboIndex] != null && 
                listOfAnswers[iComboIndex].setCorrectAnswer(iAnswerIndex);
        }

        /// <summary>
        /// set the users answer to item at the specified index
        /// </summary>
        /// <param name="iAnswerIndex">index into the list of answer combos <em>(this number is specific to the position in list)</em></param>
        /// <param name="iComboIndex">which combo box</param>
        public bool setUserAnswer(Int32 iAnswerIndex, Int32 iComboIndex)
        {
            // Both ends of the list index are clamped, unlike setCorrectAnswer; the pick is stored
            // only if it lies within that list's entries, so this cannot set a pick back to -1.
            if (iComboIndex < 0)
                iComboIndex = 0;
            else if (iComboIndex > listOfAnswers.Count - 1)
                iComboIndex = listOfAnswers.Count - 1;

            if (listOfAnswers[iComboIndex] != null && iAnswerIndex >= 0 &&
                iAnswerIndex < listOfAnswers[iComboIndex].getNumOfItems())
            {
                userAnswers[iComboIndex] = iAnswerIndex;
                return true;
            }
            return false;
        }

        /// <summary>
        /// 
        /// </summary>
        /// <returns>
        ///  0 == wrong, 1 == all correct -1 == unanswered -2 == marking later
        /// </returns>
        protected override Int32 markExam()
        {
            // something has gone wrong if :-
            // If userAnswers.Count==0 then there where no combo lists there in the first place.
            if (MarkLater || userAnswers.Count != listOfAnswers.Count)
                return StaticValues.MARK_NEEDSMARKING;

            // The question counts as unanswered only if every non-null entry's pick is -1; line
            // breaks keep a -1 pick, so they neither score nor count as answered.
            bool unanswered = true;
            Int32 score = 0;
            // index advances only on non-null entries, so it pairs with userAnswers by position as
            // long as no entry is null.
            Int32 index = 0;
            foreach (DropDownItems tmp in listOfAnswers)
                if (tmp != null)
                {
                    if (userAnswers[index] != -1)
                    {
                        unanswered = false;
                        if (userAnswers[index] == tmp.correctAnswer)
                            score++;
                    }
                    index++;
                }
            // In all-needed mode the result is 1 only when every scorable list is right, else 0;
            // otherwise, for example, 2 right picks at MarksPerItem 3 give 6.
            if (unanswered)
                return StaticValues.MARK_UNANSWERED;
            else if (MarksPerItem == StaticValues.MARKSPERITEM_ALLNEEDED)
            {
                if (score == countScorableItems())
                    return 1;
                else
                    return 0;
            }
            else
                return score * MarksPerItem;
        }

        /// <summary>
        /// Counts the real lists, skipping null and line-break entries; this count is the full mark
        /// in all-needed mode and the input to maxMarks.
        /// </summary>
        private int countScorableItems()
        {
            int count = 0;
            foreach (DropDownItems tmp in listOfAnswers)
                if (tmp != null && !tmp.IsNull)
                    count++;
            return count;
        }

        public override Int32 maxMarks()
        {
            return AnswerUtils.maxMarks(countScorableItems(), MarksPerItem);
        }

        /// <summary>
        /// Copies the settings and appearance, and passes the text segments, lists and user picks
        /// through StaticValues.DeepCopy instead of sharing them.
        /// </summary>
        public override object Clone()
        {

            DropDown newAnswerDetail = new DropDown(massStore);

            newAnswerDetail._mark = this._mark;
            newAnswerDetail._markLater = this._markLater;
            newAnswerDetail._marksPerItem = this._marksPerItem;
	        newAnswerDetail.stringArray = (List<String>)StaticValues.DeepCopy<String>(this.stringArray);
            newAnswerDetail.listOfAnswers = (List<DropDownItems>)StaticValues.DeepCopy<DropDownItems>(this.listOfAnswers);

            newAnswerDetail.BackColor = this.BackColor;
            newAnswerDetail.background = this.background;
		    newAnswerDetail.userAnswers = (List<int>)StaticValues.DeepCopy<int>(this.userAnswers);

            newAnswerDetail.FontFamily = this.FontFamily;
            newAnswerDetail.FontSize = this.FontSize;
            newAnswerDetail.ForeColor = this.ForeColor;
            newAnswerDetail.implementsBackgroundImage = this.implementsBackgroundImage;
            newAnswerDetail.MinSize = this.MinSize;
            newAnswerDetail.TimeAllowed = this.TimeAllowed;
            return newAnswerDetail;
        }
    }
}
