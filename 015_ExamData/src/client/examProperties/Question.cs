using System;
using utils;
using System.Xml;
using stores;
using System.Threading;
using examdata.client.examProperties.answers;

namespace examdata.client.examProperties
{
    /// <summary>
    /// Class <c>Question</c> defines a question item.
    /// </summary>
    [Serializable]
    public class Question : ITaltetraSerializer
    {
        #region xml serialization
        public const string XML_ClassTag = "Question";
        public const string XML_TimeTakenTag = "TimeTaken";

        private IExamMassStore massStore;

        /// <summary>
        /// A unique id for this question. Used primarily when synchronizing and 
        /// merging data.
        /// </summary>
        private uint myID;

        /// <summary>
        /// flag for knowing if this object has unsaved changes
        /// </summary>
        private bool ItemChanged;

        public QuestionDetail questionDetail;

        private AnswerDetail _answer;

        private int timeTaken =0;

        /// <summary>
        /// A flag so we know if the question has no answer or no id after parsing the xml.
        /// </summary>
        public Boolean invalid = false;

        #endregion

        #region filestore batch loading.

        /// <summary>
        /// Get this objects unique ID.
        /// </summary>
        /// <returns>unigned int</returns>
        public uint GetID()
        {
            return myID;
        }
        /// <summary>
        /// sets the id of this object, the parent exam object should manage which ids they use
        /// so they do not colide between exams.
        /// </summary>
        /// <param name="val"></param>
        public void SetID(uint val)
        {
            myID = val;
        }

        /// <summary>
        /// Flag for knowing if this object has unsaved changes.
        /// </summary>
        public bool changed
        {
            get
            {
                return ItemChanged;
            }
        }

        /// <summary>
        /// tell this object it has changed and needs saving.
        /// </summary>
        public void updateMeInStore()
        {
            ItemChanged = true;
        }

        /// <summary>
        /// update this object in the filestore in a non-blocking fire and forget way.
        /// This is done async from a new thread. the eventhandler should contain code
        /// that runs on the UI thread i.e. Invoke(new EventHandler(this.method));
        /// </summary>
        /// <param name="eventHandler">the event to run off the UI thread.</param>
        public void UpdateQuestionInStoreUIThreadSafe(EventHandler eventHandler)
        {
            if (ItemChanged == true && massStore != null)
            {
                ThreadPool.QueueUserWorkItem(new WaitCallback(massStoreUpdateThread), new object[] { myID, eventHandler });
            }
        }


        /// <summary>
        /// thread method for running the filestore update method.
        /// </summary>
        /// <param name="obj">an array holding the id and the event handler.</param>
        private void massStoreUpdateThread(object obj)
        {
            if (obj is object[])
            {
                object[] dataArray = (object[])obj;
                ItemChanged = false;
                if (dataArray[0] is uint)
                {
                    uint id = (uint)dataArray[0];
                    massStore.updateQuestion(id, this);
                }

                EventHandler eh = dataArray[1] as EventHandler;
                if (eh != null)
                    eh(this, new EventArgs());//notify the caller when the item save has finished
            }
        }
        #endregion







        public Question(uint ID, IExamMassStore p_massStore)
        {
            myID = ID;
            massStore = p_massStore;
        }

        public Question(IExamMassStore p_massStore, XmlReader reader)
        {
            massStore = p_massStore;
            PopulateFromXmlSerializer(reader);
        }

        /// <summary>
        /// Test the question has what it needs.
        /// </summary>
        /// <returns>the question detail's result if it is not good,
        /// otherwise the answer detail's result (missing text or answer when there is no detail).</returns>
        public ValidateResult Validate()
        {
            ValidateResult result = questionDetail?.Validate() ?? ValidateResult.MissingQuestionText;
            if (ValidateResult.Good != result)
                return result;

            return answerDetail?.Validate() ?? ValidateResult.MissingAnAnswer;
        }

        /// <summary>
        /// AnswerDetail for this question.
        /// </summary>
        public AnswerDetail answerDetail
        {
            get
            {
                return _answer;
            }
            set
            {
                if (value == null && _answer != null)
                {
                    _answer.saveMe -= Answer_SaveMe;
                }
                _answer = value;
                if (_answer != null)
                {
                    //subscribe to answer save

                    _answer.saveMe += Answer_SaveMe;
                }
            }
        }

        private void Answer_SaveMe()
        {
            Log.LogMessage("Exam.client.question.answersave", LogLevel.DEBUG, "Anser changed save event");
            updateMeInStore();//set the answer to be saved when we save this question.
        }

        /// <summary>
        /// How long the student has spent doing the question, in miliseconds.
        /// </summary>
        /// <returns>miliseconds</returns>
        public int getTimeTaken()
        {
            return timeTaken;
        }

        /// <summary>
        /// How long the student has spent doing the question, in miliseconds.
        /// </summary>
        /// <param name="val"></param>
        public void setTimeTaken(int val)
        {
            this.timeTaken = val;
        }

        #region ITaltetraSerializer Members
        /// <summary>
        /// Write the xml version of myself
        /// </summary>
        /// <param name="writer"></param>
        public void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);

            writer.WriteAttributeString(XML_TimeTakenTag, this.timeTaken.ToString());
            if (myID != uint.MaxValue)
                writer.WriteAttributeString("myID", myID.ToString());

            if (questionDetail != null)
                questionDetail.XmlSerialize(writer);

            if (answerDetail != null)
            {
                writer.WriteStartElement("Ans");
                answerDetail.XmlSerialize(writer);
                writer.WriteEndElement();
            }

            writer.WriteEndElement();
        }

        /// <summary>
        /// populate this object from an xmlreader if it has the correct attribute names.
        /// </summary>
        /// <param name="reader">xmlreader</param>
        public void PopulateFromXmlSerializer(XmlReader reader)
        {
            invalid = false;
            do
            {
                switch (reader.Name)
                {
                    case Question.XML_ClassTag:
                        if (reader.HasAttributes)
                        {
                            while (reader.MoveToNextAttribute())
                            {
                                switch (reader.Name)
                                {
                                    case XML_TimeTakenTag:
                                        timeTaken = Convert.ToInt32(reader.Value);
                                        break;
                                    case "myID":
                                        if (!string.IsNullOrEmpty(reader.Value))
                                        {
                                            myID = uint.Parse(reader.Value);
                                        }
                                        else
                                        {
                                            myID = uint.MaxValue;
                                        }
                                        break;
                                }
                            }
                        }
                        reader.MoveToElement();
                        break;
                    case QuestionDetail.XML_ClassTag:
                        QuestionDetail qd = new QuestionDetail(massStore);
                        qd.PopulateFromXmlSerializer(reader.ReadSubtree());
                        this.questionDetail = qd;
                        break;
                    case "Ans":
                        {
                            XmlReader inner = reader.ReadSubtree();
                            using (inner)
                            {
                                while (inner.Read())
                                {
                                    AnswerDetail ans = Question.getAnswer(massStore, inner.Name);
                                    if (ans != null)
                                    {
                                        ans.PopulateFromXmlSerializer(inner);
                                        answerDetail = ans;
                                    }
                                }
                            }
                        }
                        break;
                }
            } while (reader.Read());

            if (answerDetail == null || myID == uint.MaxValue)
                invalid = true;
        }
        #endregion

        /// <summary>
        /// A factory pattern method for getting an AnswerDetail object.
        /// </summary>
        /// <param name="massStore">where it should retrieve data from.</param>
        /// <param name="name">the name of the answer type</param>
        /// <returns>null if cannot find the right object type.</returns>
        public static AnswerDetail getAnswer(IExamMassStore massStore, String name)
        {
            AnswerDetail ans = null;
            switch (name)
            {
                case examProperties.answers.Attachment.XML_ClassTag:
                    ans = new examProperties.answers.Attachment(massStore);
                    break;
                case examProperties.answers.ColourPic.XML_ClassTag:
                    ans = new examProperties.answers.ColourPic(massStore);
                    break;
                case examProperties.answers.DragDrop.XML_ClassTag:
                    ans = new examProperties.answers.DragDrop(massStore);
                    break;
                case examProperties.answers.DropDown.XML_ClassTag:
                    ans = new examProperties.answers.DropDown(massStore);
                    break;
                case examProperties.answers.Essay.XML_ClassTag:
                    ans = new examProperties.answers.Essay(massStore);
                    break;
                case examProperties.answers.HotSpot.XML_ClassTag:
                    ans = new examProperties.answers.HotSpot(massStore);
                    break;
                case examProperties.answers.Match.XML_ClassTag:
                    ans = new examProperties.answers.Match(massStore);
                    break;
                case examProperties.answers.MultiChoice.XML_ClassTag:
                    ans = new examProperties.answers.MultiChoice(massStore);
                    break;
                case examProperties.answers.OrderRank.XML_ClassTag:
                    ans = new examProperties.answers.OrderRank(massStore);
                    break;
            }

            return ans;
        }

        public static string getNameFromAnswer(AnswerDetail ans)
        {
            if (ans is examProperties.answers.Attachment)
            {
                return examProperties.answers.Attachment.XML_ClassTag;
            }
            else if (ans is examProperties.answers.ColourPic)
            {
                return examProperties.answers.ColourPic.XML_ClassTag;
            }
            else if (ans is examProperties.answers.DragDrop)
            {
                return examProperties.answers.DragDrop.XML_ClassTag;

            }
            else if (ans is examProperties.answers.DropDown)
            {
                return examProperties.answers.DropDown.XML_ClassTag;
            }
            else if (ans is examProperties.answers.Essay)
            {
                return examProperties.answers.Essay.XML_ClassTag;
            }
            else if (ans is examProperties.answers.HotSpot)
            {
                return examProperties.answers.HotSpot.XML_ClassTag;
            }
            else if (ans is examProperties.answers.Match)
            {
                return examProperties.answers.Match.XML_ClassTag;

            }
            else if (ans is examProperties.answers.MultiChoice)
            {
                return examProperties.answers.MultiChoice.XML_ClassTag;
            }
            else if (ans is examProperties.answers.OrderRank)
            {
                return examProperties.answers.OrderRank.XML_ClassTag;
            }
            return null;

        }

        public static String[] getListOfTypes()
        {
            return new String[] { examProperties.answers.Attachment.XML_ClassTag, examProperties.answers.ColourPic.XML_ClassTag,
            examProperties.answers.DragDrop.XML_ClassTag, examProperties.answers.DropDown.XML_ClassTag, examProperties.answers.Essay.XML_ClassTag,
            examProperties.answers.HotSpot.XML_ClassTag, examProperties.answers.Match.XML_ClassTag, examProperties.answers.MultiChoice.XML_ClassTag,
            examProperties.answers.OrderRank.XML_ClassTag};
        }
        /// <summary>
        /// Gets the name that is used to hold this question's items.
        /// </summary>
        /// <returns>the question text with line breaks replaced by spaces.</returns>
        public String Name
        {
            get
            {
                if (questionDetail == null)
                {
                    return "";
                }
                String effectiveName = questionDetail.text;
                if (!String.IsNullOrEmpty(effectiveName))
                {
                    effectiveName = effectiveName.Replace('\r', ' ');
                    effectiveName = effectiveName.Replace('\n', ' ');
                }
                return effectiveName;
            }
        }

        /// <summary>
        /// is this attachID in this question? If so this question can not be deleted.
        /// </summary>
        /// <param name="idx">the id of the attachment</param>
        /// <returns>true if the question or its answer uses the attachment.</returns>
        public Boolean containsAttachmentID(UInt32 idx)
        {
            if (questionDetail.containsAttachmentID(idx))
                return true;

            if (answerDetail.containsAttachmentID(idx))
                return true;

            return false;
        }

        public bool hasAttachments()
        {
            if (questionDetail.hasAttachments())
                return true;

            if (answerDetail.hasAttachments())
                return true;

            return false;
        }
    }
}
