/*
 * Holds a typed answer and marks it by searching the user's text for a list of correct keywords.
 * Each keyword counts when it appears as a whole phrase bounded by whitespace or by the ends of
 * the text. Authors build the keyword list with addCorrectAnswer and removeCorrectAnswer, and
 * Validate checks it before use. markExam and maxMarks turn the list into a score, unless the
 * question is left for manual marking. XmlSerialize writes the question settings, the comma-joined
 * keywords and then the student data into one Essay element, and the two Populate methods read
 * those attributes back.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using stores;
using System.Drawing;
using utils;

namespace examdata.client.examProperties.answers
{
    /// <summary>
    /// Used for typed answers
    /// </summary>
    public class Essay : AnswerDetail
    {
        /// <summary>
        /// Correct keywords or phrases. addCorrectAnswer keeps out exact duplicates, but keywords
        /// read from XML are appended as they come.
        /// </summary>
        private List<string> correctKeywords = new List<string>();

        /// <summary>
        /// These settings run before SetDefaults, so matching starts case-insensitive and the user
        /// text starts empty. An Essay never takes a background image.
        /// </summary>
        public Essay(IExamMassStore p_massStore) : base(p_massStore)
        {
            this.implementsBackgroundImage = false;
            this.IgnoreCaseInKeywords = true;
            this.UserText = string.Empty;
            this.SetDefaults();
        }

        /// <summary>
        /// A question left for manual marking passes with no keywords; any other Essay needs at
        /// least one keyword.
        /// </summary>
        internal override ValidateResult Validate()
        {
            if (!this.MarkLater && this.correctKeywords.Count == 0)
                return ValidateResult.MissingCorrectAnswer;

            return ValidateResult.Good;
        }

        public void addCorrectAnswer(string answer)
        {
            // List.Contains uses exact, case-sensitive string equality, so "Cat" and "cat" can
            // both be stored even when IgnoreCaseInKeywords is on.
            if (!this.correctKeywords.Contains(answer))
                this.correctKeywords.Add(answer);
        }

        /// <summary>The correct keywords in user text to use for grading</summary>
        public List<string> CorrectAnswers { get { return this.correctKeywords; } }

        /// <summary>
        /// Should the marking be case-insensitive
        /// </summary>
        public bool IgnoreCaseInKeywords { get; set; }

        /// <summary>
        /// What the user typed as their answer
        /// </summary>
        public string UserText { get; set; }

        /// <summary>
        /// Remove an answer from the correct answer list that will be
        /// used when grading the exam
        /// </summary>
        /// <param name="answer"></param>
        public void removeCorrectAnswer(string answer)
        {
            // Removes only the first exact match; a keyword that is not in the list is ignored.
            this.correctKeywords.Remove(answer);
        }

        /// <summary>
        /// Returns the manual-marking marker when MarkLater is set. Otherwise each keyword found
        /// earns MarksPerItem, e.g. 3 of 4 keywords at 2 marks each gives 6, unless MarksPerItem is
        /// the all-needed value.
        /// </summary>
        protected override int markExam()
        {
            // This question will be manually marked
            if (this.MarkLater)
                return StaticValues.MARK_NEEDSMARKING;

            // Counts keywords found at least once; a keyword that appears several times in the
            // text still adds one.
            int correctKeywordInAnswer = 0;

            // Regex.Escape makes each keyword match literally, and the lookarounds need whitespace
            // or a text boundary on both sides. With keyword cat, "a cat sat" matches but "cats"
            // and "cat." do not, and a keyword containing spaces matches as a phrase.
            foreach (string keyWord in this.correctKeywords)
            {
                // the keyword is only counted if there is spaces before and after its relative index in the
                // userText unless it is the beginning or ending of the userText

                string pattern = string.Format(@"(?<=\s|^){0}(?=\s|$)", Regex.Escape(keyWord));

                // IgnoreCaseInKeywords switches every keyword between case-insensitive and
                // exact-case matching.
                RegexOptions option =
                    this.IgnoreCaseInKeywords ? RegexOptions.IgnoreCase : RegexOptions.None;
                if (Regex.IsMatch(this.UserText, pattern, option))
                    ++correctKeywordInAnswer;
            }

            // Mark the exam

            // if no marks for partially correct, then this was marked correct
            // only if they got them all right
            if (this.MarksPerItem == StaticValues.MARKSPERITEM_ALLNEEDED)
            {
                // In all-needed mode the answer earns 1 only when every keyword was found. An
                // empty keyword list gives 0, because the count is then 0.
                if (correctKeywordInAnswer == 0 || correctKeywordInAnswer != this.correctKeywords.Count)
                    return 0;

                return 1;
            }

            // markes per each correct answer
            return correctKeywordInAnswer * this.MarksPerItem;
        }

        /// <summary>
        /// The maximum comes from the keyword count and MarksPerItem through AnswerUtils.maxMarks.
        /// </summary>
        public override int maxMarks()
        {
            return AnswerUtils.maxMarks(this.correctKeywords.Count, this.MarksPerItem);
        }

        public const string XML_ClassTag = "Essay";

        public override void GenerateXmlStudent(System.Xml.XmlWriter writer)
        {
            // The mark is written only once it is a real score, not the unanswered or
            // needs-marking marker. The user text is written every time.
            if (this._mark != StaticValues.MARK_UNANSWERED && this._mark != StaticValues.MARK_NEEDSMARKING)
                writer.WriteAttributeString(XML_Mark, this._mark.ToString());
            writer.WriteAttributeString(XML_UserTag, this.UserText);
        }

        public override void PopulateFromXmlStudent(XmlReader reader)
        {
            // Walks the reader to the end of the input and takes the mark and user text from every
            // Essay element with attributes. MoveToElement leaves the attribute list and returns
            // to the element so that Read carries on from there.
            do
            {
                if (reader.Name == XML_ClassTag && reader.HasAttributes)
                {
                    while (reader.MoveToNextAttribute())
                    {
                        switch (reader.Name)
                        {
                            case XML_Mark:
                                setMark(Convert.ToInt32(reader.Value));
                                break;
                            case XML_UserTag:
                                this.UserText = reader.Value;
                                break;
                            default:
                                break;
                        }
                    }
                    reader.MoveToElement();
                }
            } while (reader.Read());
        }

        public override void XmlSerialize(System.Xml.XmlWriter writer)
        {
            // GenerateXmlStudent adds its attributes to this same element, so it must run before
            // WriteEndElement closes it.
            writer.WriteStartElement(XML_ClassTag);
            writer.WriteAttributeString(XML_MarkLaterTag, this._markLater.ToString());
            writer.WriteAttributeString(XML_MarksPerItemTag, this._marksPerItem.ToString());
            writer.WriteAttributeString(XML_TimeAllowedTag, this.TimeAllowed.ToString());
            writer.WriteAttributeString(XML_MinSizeTag, this.MinSize.Width.ToString() + "," + this.MinSize.Height.ToString());
            SerializeHelper.XMLSerializeColorAsAttrib(this.BackColor, XML_BackColor, writer);
            SerializeHelper.XMLSerializeColorAsAttrib(this.ForeColor, XML_ForeColor, writer);

            // Store the correct keywords
            if (this.correctKeywords != null && this.correctKeywords.Count > 0)
            {
                // Keywords are joined with commas, e.g. red and blue become "red,blue", and the
                // reader splits on commas to rebuild the list.
                StringBuilder correctString = new StringBuilder();

                foreach (string keyWord in this.correctKeywords)
                {
                    if (correctString.Length > 0)
                        correctString.Append(',');
                    correctString.Append(keyWord);
                }

                writer.WriteAttributeString(XML_CorrectTag, correctString.ToString());
            }

            // Store student data if there is any
            this.GenerateXmlStudent(writer);

            writer.WriteEndElement();
        }

        public override void PopulateFromXmlSerializer(XmlReader reader)
        {
            // Reads every attribute of each Essay element met before the reader ends. Correct
            // keywords are appended to whatever list is already held.
            do
            {
                if (reader.Name == XML_ClassTag && reader.HasAttributes)
                {
                    while (reader.MoveToNextAttribute())
                    {
                        switch (reader.Name)
                        {
                            case XML_MarkLaterTag:
                                this._markLater = Convert.ToBoolean(reader.Value);
                                break;
                            case XML_Mark:
                                setMark(Convert.ToInt32(reader.Value));
                                break;
                            case XML_MarksPerItemTag:
                                this._marksPerItem = Convert.ToInt32(reader.Value);
                                break;
                            case XML_TimeAllowedTag:
                                this.TimeAllowed = Convert.ToInt32(reader.Value);
                                break;
                            case XML_MinSizeTag:
                                // MinSize is stored as width,height. A value without a comma
                                // leaves MinSize unchanged, and non-numeric parts make
                                // Convert.ToInt32 throw.
                                string[] minSz = reader.Value.Split(new char[] { ',' });
                                if (minSz.Length > 1)
                                    this.MinSize = new Size(Convert.ToInt32(minSz[0]), Convert.ToInt32(minSz[1]));
                                break;
                            case XML_UserTag:
                                this.UserText = reader.Value;
                                break;
                            case XML_CorrectTag:
                                this.correctKeywords.AddRange(reader.Value.Split(new char[] { ',' }));
                                break;
                            case XML_BackColor:
                                this.BackColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                break;
                            case XML_ForeColor:
                                this.ForeColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                break;
                            default:
                                break;
                        }
                    }
                    reader.MoveToElement();
                }
            } while (reader.Read());
        }

        /// <summary>
        /// Creates a new copy of this Essay
        /// </summary>
        /// <returns>Essay</returns>
        public override object Clone()
        {
            // Object initializer values are applied after the constructor, so they replace its
            // defaults and whatever SetDefaults set. The keyword list goes through
            // StaticValues.DeepCopy, while the other members are assigned directly.
            return new Essay(this.massStore)
            {
                _mark = this._mark,
                _markLater = this._markLater,
                _marksPerItem = this._marksPerItem,
                correctKeywords = StaticValues.DeepCopy(this.correctKeywords),
                IgnoreCaseInKeywords = this.IgnoreCaseInKeywords,
                UserText = this.UserText,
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
