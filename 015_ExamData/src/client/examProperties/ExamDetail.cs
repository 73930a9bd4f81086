/*
 * Holds one exam's settings and the ordered list of its question IDs, while the questions
 * themselves live in an IExamMassStore and are looked up by those IDs. Edits mark the exam as
 * changed through updateMeInStore, and UpdateExamInStoreUIThreadSafe later writes it back to the
 * store on a thread-pool thread. During a sitting, display positions can be mapped through a
 * random permutation to stored positions. Once startExam has run, SetQuestion blocks moving
 * backward unless that is allowed. The whole exam serializes as attributes of one Exam element,
 * with the question IDs and random order as delimited strings.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using examdata.client.examProperties.answers;
using utils;

namespace examdata.client.examProperties
{
    [Serializable]
    public class ExamDetail : ITaltetraSerializer, IXmlSerializable
    {
        public const String XML_ClassTag = "Exam";
        public const String XML_RandomOrderTag = "ExStudentSeenOrder";
        public const String XML_StuUserTag = "ExUser";
        public const String XML_StuCompTag = "ExComputer";
        public const String XML_FinishedTag = "ExFinished";
        public const String XML_LayoutTag = "ExLayout";
        public const String XML_StartTimeTag = "ExStartTime";
        public const String XML_TimeAllowedTag = "ExTimeAllowed";
        public const String XML_CanGoBackTag = "ExCanGoBack";
        public const String XML_QuestionOrderTag = "ExQuestionOrder";
        public const String XML_NameTag = "ExName";
        public const String XML_TeachUserTag = "ExTUser";
        public const String XML_TeachCompTag = "ExTComp";

        public const String XML_AllowJumpTag = "ExAllowJump";

        public const String XML_GradeIDTag = "GradeID";
        public const String XML_QuestionsTag = "QuestionList";
        public const String XML_IDTag = "myID";

        public enum Order
        { Straight, Random };

        /// <summary>
        /// Several lookups dereference this without a null check, so an exam built with the
        /// parameterless constructor needs setMassStore before questions or grading are fetched.
        /// </summary>
        private stores.IExamMassStore massStore = null;
        public void setMassStore(stores.IExamMassStore _ms)
        {
            massStore = _ms;
        }
        private uint myID;

        public ExamDetail(uint ID, stores.IExamMassStore p_examstore)
        {
            myID = ID;
            massStore = p_examstore;
        }

        /// <summary>
        /// The reader is consumed to its end by PopulateFromXmlSerializer.
        /// </summary>
        public ExamDetail(stores.IExamMassStore p_examstore, XmlReader reader)
        {
            massStore = p_examstore;
            PopulateFromXmlSerializer(reader);
        }

        public ExamDetail()
        {
        }

        public uint GetID()
        {
            return myID;
        }

        public void SetID(uint val)
        {
            myID = val;
        }

        /// <summary>
        /// Dirty flag set by updateMeInStore and cleared by the background store update.
        /// </summary>
        private bool ItemChanged = false;

        public bool changed => ItemChanged;

        public void updateMeInStore()
        {
            ItemChanged = true; // Don't thread this as it may cause items not to be saved if changed in exam and then exam closed quickly.
        }

        /// <summary>
        /// Does nothing unless a change is pending and a store is attached; the ID is captured now,
        /// so a later SetID does not redirect this update.
        /// </summary>
        public void UpdateExamInStoreUIThreadSafe(EventHandler eventHandler)
        {
            if (ItemChanged && massStore != null)
            {
                ThreadPool.QueueUserWorkItem(massStoreUpdateThread, new object[] { myID, eventHandler });
            }
        }

        /// <summary>
        /// Clears the flag before writing, so edits made while the store update runs mark the exam
        /// changed again and are picked up by the next call. The handler, if given, is raised on
        /// the pool thread after the write, so any UI work in it has to be marshalled by the
        /// caller.
        /// </summary>
        private void massStoreUpdateThread(Object obj)
        {
            if (obj is object[])
            {
                object[] args = (object[])obj;
                ItemChanged = false;
                if (args[0] is uint)
                {
                    uint storeID = (uint)args[0];
                    massStore.updateExam(storeID, this);
                }

                if (args[1] is EventHandler mEvent)
                {
                    mEvent(this, new EventArgs());
                }
            }
        }

        public string TeacherUserName { get; set; }

        public string TeacherComputer { get; set; }

        public string Name { get; set; }

        public string UserName { get; set; }

        public string Computer { get; set; }

        private int timeTaken = 0;
        /// <summary>
        /// Starts as StaticValues.TIMING_UNLIMITED_RECORD, the value the timing code here skips as
        /// having no limit.
        /// </summary>
        private int _timeAllowed = StaticValues.TIMING_UNLIMITED_RECORD;

        public int TimeAllowed
        {
            get => _timeAllowed;
            set => _timeAllowed = value;
        }

        /// <summary>
        /// static method that takes an exam and will return a int of the total time that would be required by adding together all the questiontimes
        /// </summary>
        /// <param name="exam">exam you want to get the calculated time from its questions.</param>
        /// <returns>full time or -1 if no questions time limits set</returns>
        public static int getTotalQuestionTimesForExam(ExamDetail exam)
        {
            // Sums only limited question times, so 60, unlimited and 30 give 90. A zero total,
            // including when every question is unlimited, is reported as TIMING_UNLIMITED_RECORD.
            // Every ID must resolve in the store, since the lookup result is dereferenced
            // directly.
            int returntime = 0;

            foreach (uint storeID in exam.questionsStoreIndexIds)
            {
                int tmp = exam.massStore.getQuestion(storeID).answerDetail.TimeAllowed;
                if (tmp != StaticValues.TIMING_UNLIMITED_RECORD)
                {
                    returntime += tmp;
                }
            }
            if (returntime == 0) returntime = StaticValues.TIMING_UNLIMITED_RECORD;
            return returntime;
        }

        public int getTimeTaken()
        {
            return timeTaken;
        }

        public void setTimeTaken(int val)
        {
            timeTaken = val;
        }

        private LayoutScheme _layoutSchemeChoice = LayoutScheme.ONEBYONELAYOUT;
        public LayoutScheme layoutSchemeChoice
        {
            get => _layoutSchemeChoice;
            set => _layoutSchemeChoice = value;
        }

        /// <summary>
        /// UInt32.MaxValue means no grading scheme is chosen; getGradingToApply then returns null
        /// without touching the store.
        /// </summary>
        private uint _gradingID = UInt32.MaxValue;
        public uint gradingToApplyID
        {
            get => _gradingID;
            set => _gradingID = value;
        }

        public GradingScheme getGradingToApply()
        {
            if (gradingToApplyID != UInt32.MaxValue)
            {
                return massStore.getGradeScheme(gradingToApplyID);
            }
            else
            {
                return null;
            }
        }

        private bool _markLater = false;

        public bool IsMarkLater
        {
            get => _markLater;
            set => _markLater = value;
        }

        private DateTime _startTime = new DateTime();

        public DateTime StartTime
        {
            get => _startTime;
            set => _startTime = value;
        }

        private bool _ExamFinished = false;

        public bool IsExamFinished => _ExamFinished;

        public void startExam()
        {
            // Backdates the start by the time already used so elapsed time continues from where it
            // stopped; with 120 seconds taken, StartTime becomes now minus 120 seconds.
            _startTime = DateTime.Now.AddSeconds(-1 * getTimeTaken());
            startQuestions();
        }

        public void finishExam()
        {
            _ExamFinished = true;
        }

        /// <summary>
        /// Mark-later exams report MARK_NEEDSMARKING without scoring. Otherwise the marks of all
        /// found questions are summed, leaving out the needs-marking and unanswered sentinels, so
        /// an exam with no marked answers scores 0.
        /// </summary>
        public int Mark()
        {
            int ret = 0;
            if (IsMarkLater)
            {
                return StaticValues.MARK_NEEDSMARKING;
            }
            foreach (uint storeID in questionsStoreIndexIds)
            {
                Question myQuestion = massStore.getQuestion(storeID);
                if (myQuestion != null && myQuestion.answerDetail != null)
                {
                    int tmp = myQuestion.answerDetail.mark();
                    if (tmp != StaticValues.MARK_NEEDSMARKING && tmp != StaticValues.MARK_UNANSWERED)
                    {
                        ret += tmp;
                    }
                }
            }
            return ret;
        }

        private Order _questionOrder;

        public Order QuestionOrder
        {
            get => _questionOrder;
            set => _questionOrder = value;
        }

        public void AddQuestion(Question toAdd, int position)
        {
            // position may equal Count, which appends; larger values throw here, and a negative
            // one makes List.Insert throw ArgumentOutOfRangeException.
            if (position > questionsStoreIndexIds.Count)
            {
                throw new IndexOutOfRangeException(String.Format("add question at {0}, must be less than {1}", position, questionsStoreIndexIds.Count));
            }
            questionsStoreIndexIds.Insert(position, toAdd.GetID());
            updateMeInStore();
        }

        /// <summary>
        /// iPos is a stored position, not a display position; RemoveAt throws
        /// ArgumentOutOfRangeException for an invalid one.
        /// </summary>
        public void RemoveQuestionAtPos(int iPos)
        {
            questionsStoreIndexIds.RemoveAt(iPos);
            updateMeInStore();
        }

        /// <summary>
        /// Writes the question back to the store under the ID at stored position iPos; the exam's
        /// own ID list is unchanged, so its changed flag is left alone.
        /// </summary>
        public void UpdateQuestion(Question updatedQuestion, int iPos)
        {
            if (iPos >= 0 && iPos < questionsStoreIndexIds.Count)
            {
                massStore.updateQuestion(questionsStoreIndexIds[iPos], updatedQuestion);
            }
            else
            {
                throw new IndexOutOfRangeException();
            }
        }

        /// <summary>
        /// Moves within stored order and leaves the changed flag as it is. The target index applies
        /// after removal, so [a,b,c] with oldIndex 0 and newIndex 2 becomes [b,c,a]. A negative
        /// target is clamped to 0, while one larger than the shortened list's count makes Insert
        /// throw.
        /// </summary>
        public void MoveQuestion(int oldIndex, int newIndex)
        {
            uint moveStoreID = questionsStoreIndexIds[oldIndex];
            questionsStoreIndexIds.RemoveAt(oldIndex);
            if (newIndex < 0)
            {
                newIndex = 0;
            }
            questionsStoreIndexIds.Insert(newIndex, moveStoreID);
        }

        /// <summary>
        /// Store IDs in authoring order; display positions map into it through randomOrder.
        /// </summary>
        public List<uint> questionsStoreIndexIds = new List<uint>();

        /// <summary>
        /// Uses stored order, ignoring any random permutation.
        /// </summary>
        public Question GetQuestionByIndexInThisExam(int index)
        {
            return massStore.getQuestion(questionsStoreIndexIds[index]);
        }

        /// <summary>
        /// Translates a display position to a stored one, without the back-navigation check
        /// SetQuestion applies.
        /// </summary>
        public Question GetQuestion(int x)
        {
            return massStore.getQuestion(questionsStoreIndexIds[DeRandomQuestionID(x)]);
        }

        protected Boolean HasBeenRandomized = false;
        /// <summary>
        /// Permutation of stored positions indexed by display position, consulted only while
        /// HasBeenRandomized is true.
        /// </summary>
        protected List<int> randomOrder = new List<int>();

        /// <summary>
        /// With randomOrder [2,0,1] and randomization on, display position 0 maps to stored
        /// position 2; with it off the position passes through unchanged. The range check uses the
        /// question count, so randomOrder must be at least that long.
        /// </summary>
        public int DeRandomQuestionID(int x)
        {
            if (x >= 0 && x < questionsStoreIndexIds.Count)
            {
                int retIndex;
                if (HasBeenRandomized)
                {
                    retIndex = randomOrder[x];
                }
                else
                {
                    retIndex = x;
                }
                return retIndex;
            }
            else
            {
                throw new IndexOutOfRangeException("index=" + x + " out of bounds count=" + questionsStoreIndexIds.Count);
            }
        }

        /// <summary>
        /// Last display position handed out by SetQuestion; once started, it is the lower bound
        /// when going back is not allowed.
        /// </summary>
        private int currentQuestion;
        private Boolean started = false;
        /// <summary>
        /// Returns the question at display position x after the same mapping as DeRandomQuestionID.
        /// Before startQuestions any position is allowed. After it, a position lower than the
        /// current one throws NotSupportedException unless IsAllowedToGoBack, so with current 3 a
        /// request for 2 fails while 3 or 4 succeed.
        /// </summary>
        public Question SetQuestion(int x)
        {
            //Note indexOutOfRangeExceptions not caught here should be caught in code calling setquestion.
            int thisQuestion;
            if (x >= 0 && x < questionsStoreIndexIds.Count)
            {
                if (HasBeenRandomized)
                {
                    thisQuestion = randomOrder[x];
                }
                else
                {
                    thisQuestion = x;
                }
                if (!started || (IsAllowedToGoBack || (x >= currentQuestion)))
                {
                    currentQuestion = x;
                    return massStore.getQuestion(questionsStoreIndexIds[thisQuestion]);
                }
                else
                {
                    Log.LogMessage("exam.client.examdetail", LogLevel.L_ERROR, "exam started and notAllowedToGoBack");
                    throw new NotSupportedException("started and not allowed to go back");
                }
            }
            else
            {
                string errString = string.Format("index={0} out of bounds count={1}", x, questionsStoreIndexIds.Count);
                Log.LogMessage("exam.client.examdetail", LogLevel.L_ERROR, errString);
                throw new IndexOutOfRangeException(errString);
            }
        }

        /// <summary>
        /// Switches between stored order and the student's random order without discarding the
        /// permutation; studentView only takes effect when one exists.
        /// </summary>
        public void TeacherDisplayOrder(Boolean studentView)
        {
            if (studentView && randomOrder.Count > 0)
            {
                HasBeenRandomized = true;
            }
            else
            {
                HasBeenRandomized = false;
            }
        }

        /// <summary>
        /// Ignored once questions have started, so a sitting's order cannot change mid-exam. Builds
        /// the identity list 0..Count-1 and hands it to AnswerUtils.RandomizeOrder, so the
        /// permutation covers only the questions present at this moment.
        /// </summary>
        public void RandomizeOrder()
        {
            if (!started)
            {
                randomOrder.Clear();
                for (int i = 0; i < questionsStoreIndexIds.Count; i++)
                {
                    randomOrder.Insert(i, i);
                }

                HasBeenRandomized = true;
                AnswerUtils.RandomizeOrder(randomOrder);
            }
        }

        /// <summary>
        /// Returns the live list, not a copy, or null when no order has been built.
        /// </summary>
        public List<int> getRandomOrder()
        {
            if (randomOrder != null && randomOrder.Count > 0)
            {
                return randomOrder;
            }

            return null;
        }

        /// <summary>
        /// An empty list switches randomization off; any other list is taken by reference as the
        /// display permutation, such as one restored from XML.
        /// </summary>
        public void setRandomOrder(List<int> order)
        {
            if (order.Count < 1)
            {
                randomOrder = null;
                HasBeenRandomized = false;
            }
            else
            {
                randomOrder = order;
                HasBeenRandomized = true;
            }
        }

        /// <summary>
        /// Marks the sitting as started and resets the current position to the first question,
        /// which turns on the back-navigation rule in SetQuestion.
        /// </summary>
        public void startQuestions()
        {
            started = true;
            currentQuestion = 0;
        }

        private Boolean _allowedToGoBack = true;

        public Boolean IsAllowedToGoBack
        {
            get => _allowedToGoBack;
            set => _allowedToGoBack = value;
        }

        public int GetNumberOfQuestions()
        {
            return questionsStoreIndexIds.Count;
        }

        /// <summary>
        /// Booleans are written as True or False, the layout enum by name and the order enum as its
        /// integer. The start time goes through ToBinary so it round-trips with its DateTimeKind.
        /// The random order is written only while it is in use.
        /// </summary>
        public void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
            writer.WriteAttributeString(XML_StuUserTag, UserName);
            writer.WriteAttributeString(XML_StuCompTag, Computer);
            writer.WriteAttributeString(XML_GradeIDTag, "" + gradingToApplyID);
            writer.WriteAttributeString(XML_QuestionsTag, SerializeHelper.getDelimitedStringFromuintList(questionsStoreIndexIds));
            writer.WriteAttributeString(XML_FinishedTag, "" + _ExamFinished);
            writer.WriteAttributeString(XML_LayoutTag, "" + _layoutSchemeChoice);
            writer.WriteAttributeString("MarkLater", "" + _markLater);
            writer.WriteAttributeString(XML_StartTimeTag, "" + _startTime.ToBinary());
            writer.WriteAttributeString(XML_TimeAllowedTag, "" + _timeAllowed);
            writer.WriteAttributeString(XML_CanGoBackTag, "" + IsAllowedToGoBack);
            writer.WriteAttributeString(XML_QuestionOrderTag, "" + (int)QuestionOrder);
            writer.WriteAttributeString(XML_NameTag, Name);
            writer.WriteAttributeString(XML_TeachUserTag, TeacherUserName);
            writer.WriteAttributeString(XML_TeachCompTag, TeacherComputer);
            writer.WriteAttributeString(XML_IDTag, "" + myID);
            if (HasBeenRandomized && randomOrder.Count > 0)
            {
                writer.WriteAttributeString(XML_RandomOrderTag, SerializeHelper.getDelimitedStringFromIntList(randomOrder));
            }

            writer.WriteEndElement();
        }

        /// <summary>
        /// Scans from the current node to the end of the reader; each Exam element's attributes
        /// overwrite the matching fields, unknown ones are ignored and absent ones keep their
        /// current values. Malformed numbers, booleans or enum names throw from the Convert, Parse
        /// or Enum.Parse calls.
        /// </summary>
        public void PopulateFromXmlSerializer(XmlReader reader)
        {
            do
            {
                string name = reader.Name;
                string unusedValue = reader.Value;
                if (name == XML_ClassTag)
                {
                    if (reader.HasAttributes)
                    {
                        while (reader.MoveToNextAttribute())
                        {
                            switch (reader.Name)
                            {
                                case XML_StuCompTag:
                                    Computer = reader.Value;
                                    break;

                                case XML_FinishedTag:
                                    _ExamFinished = Convert.ToBoolean(reader.Value);
                                    break;

                                case XML_LayoutTag:
                                    _layoutSchemeChoice = (LayoutScheme)Enum.Parse(typeof(LayoutScheme), reader.Value);
                                    break;

                                case "MarkLater":
                                    _markLater = Convert.ToBoolean(reader.Value);
                                    break;

                                case XML_StartTimeTag:
                                    _startTime = DateTime.FromBinary(Convert.ToInt64(reader.Value));
                                    break;

                                case XML_TimeAllowedTag:
                                    _timeAllowed = Convert.ToInt32(reader.Value);
                                    break;

                                case XML_StuUserTag:
                                    UserName = reader.Value;
                                    break;

                                case XML_CanGoBackTag:
                                    IsAllowedToGoBack = Convert.ToBoolean(reader.Value);
                                    break;

                                case XML_QuestionOrderTag:
                                    QuestionOrder = (Order)Convert.ToInt32(reader.Value);
                                    break;

                                case XML_NameTag:
                                    Name = reader.Value;
                                    break;

                                case XML_TeachUserTag:
                                    TeacherUserName = reader.Value;
                                    break;

                                case XML_TeachCompTag:
                                    TeacherComputer = reader.Value;
                                    break;

                                case XML_RandomOrderTag:
                                    // Goes through setRandomOrder so the randomized flag follows
                                    // the restored list.
                                    setRandomOrder(SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                    break;

                                case XML_GradeIDTag:
                                    gradingToApplyID = UInt32.Parse(reader.Value);
                                    break;

                                case XML_QuestionsTag:
                                    // Replaces the list object, so a reference to
                                    // questionsStoreIndexIds taken earlier no longer reflects this
                                    // exam.
                                    questionsStoreIndexIds = SerializeHelper.getuintListFromDelimitedString(reader.Value);
                                    break;

                                case XML_IDTag:
                                    myID = Convert.ToUInt32(reader.Value);
                                    break;

                                default:
                                    break;
                            }
                        }
                    }

                    reader.MoveToElement(); //Moves the reader back to the element node.
                }
            }
            while (reader.Read());
        }

        /// <summary>
        /// No schema is offered; IXmlSerializable allows null here.
        /// </summary>
        public XmlSchema GetSchema()
        {
            return null;
        }

        /// <summary>
        /// Advances to the first Exam node and hands over; PopulateFromXmlSerializer then reads to
        /// the end, so this loop finishes once it returns.
        /// </summary>
        public void ReadXml(XmlReader reader)
        {
            while (reader.Read())
            {
                if (reader.Name == XML_ClassTag)
                {
                    PopulateFromXmlSerializer(reader);
                }
            }
        }

        /// <summary>
        /// Writes a complete Exam element inside the wrapper element the serializer has already
        /// opened.
        /// </summary>
        public void WriteXml(XmlWriter writer)
        {
            XmlSerialize(writer);
        }

        /// <summary>
        /// An exam without questions fails with MissingQuestions; otherwise the first non-Good
        /// result from a question's own Validate is returned. IDs that match no stored question, or
        /// a missing store, are skipped rather than reported.
        /// </summary>
        public ValidateResult validate()
        {
            if (GetNumberOfQuestions() < 1)
            {
                return ValidateResult.MissingQuestions;
            }
            foreach (uint storeID in questionsStoreIndexIds)
            {
                Log.LogMessage("Exam.examdetail", LogLevel.L_DEBUG, "massstore={0} question={1}", massStore, massStore != null ? (massStore.getQuestion(storeID)?.ToString() ?? "NULL question") : "NULL massstore");
                if (massStore != null && massStore.getQuestion(storeID) != null)
                {
                    ValidateResult ret = massStore.getQuestion(storeID).Validate();
                    if (ret != ValidateResult.Good)
                    {
                        return ret;
                    }
                }
            }
            return ValidateResult.Good;
        }
    }
}
