using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;
using TaltetraCommon;


namespace ExamDll
{
    public enum EExamType
    {
        EXAMTYPE_PERQUESTION = 0,
        EXAMTYPE_PERMARK = 1,
    };

    public delegate void ExceptionHandlerDelegate(Exception ex);

    /// <summary>
    /// Base Exam class
    /// </summary>
    public class Exam
    {
        // member variables
        List<Question> _listQuestions = new List<Question>();
        string _strExaminee;
        EExamType _examType;
        int _iCurrentNum = -1;

        int _iNumCorrect = -1;
        int _iNumPassed = -1;

        int _iExamDuration;
        private bool _bExamComplete = false;

        private static ExceptionHandlerDelegate _ExceptionHandlerDelegate;

        public void SetExceptionHandlerDelegate(ExceptionHandlerDelegate del)
        {
            _ExceptionHandlerDelegate = del;
        }

        public static ExceptionHandlerDelegate GetExceptionHandlerDelegate()
        {
            return _ExceptionHandlerDelegate;
        }

        public bool ExamComplete
        {
            get { return _bExamComplete; }
            set { _bExamComplete = value; }
        }


        public int CurrentQuestionArrayNumber
        {
            get { return _iCurrentNum; }
            set { _iCurrentNum = value; }
        }

        public int ExamDuration
        {
            get { return _iExamDuration; }
            set { _iExamDuration = value; }
        }

        public EExamType ExamType
        {
            get { return _examType; }
            set { _examType = value; }
        }

        // yuk - need this for serialization
        public List<Question> Questions
        {
            get { return _listQuestions; }
            set { _listQuestions = value; }
        }

        public string Examinee
        {
            get { return _strExaminee; }
            set { _strExaminee = value; }
        }

        // get the number of question this exam has
        public int NumQuestions
        {
            get { return _listQuestions.Count; }
        }

        // get hte number of marks that this exam has available
        //
        // if exam is PERMARKED each questions possible answers are 
        // counted
        //
        // otherwise just number of questions are counted as
        // each question has 1 point
        public int NumAvailableMarks
        {
            get
            {
                int iMarks = 0;
                try
                {
                    if (_examType == EExamType.EXAMTYPE_PERQUESTION)
                        iMarks = _listQuestions.Count;
                    else
                    {
                        foreach (Question q in _listQuestions)
                        {
                            iMarks += q.PossibleAnswers.Count;
                        }
                    }
                }
                catch (Exception)
                {
                    iMarks = 0;
                }
                return iMarks;
            }
        }

        public int NumQuestionsCorrect
        {
            get { return _iNumCorrect; }
            set { _iNumCorrect = value; }
        }

        public int NumQuestionsPassed
        {
            get { return _iNumPassed; }
            set { _iNumPassed = value; }
        }

        public bool FinishedQuestions
        {
            get
            {
                if (_iCurrentNum == _listQuestions.Count - 1)
                    return true;
                return false;
            }
        }

        public bool FirstQuestion
        {
            get
            {
                if (_iCurrentNum == 0)
                    return true;
                return false;
            }
        }

        public bool LastQuestion
        {
            get
            {
                if (_iCurrentNum == _listQuestions.Count - 2)
                    return true;
                return false;
            }
        }

        /// <summary>
        /// as the questions get randomised we allocate question ids here
        /// </summary>
        public void ResetQuestionNumbers()
        {
            for (int i = 0; i < _listQuestions.Count; i++)
            {
                _listQuestions[i].QuestionNumber = (i + 1);
            }
        }

        public string GetSerializedIgnoreQuestion()
        {
            try
            {
                // need XMLAttributes so we can ignore fields
                XmlAttributeOverrides overrides = new XmlAttributeOverrides();
                XmlAttributes attrs = new XmlAttributes();

                attrs.XmlIgnore = true;
                overrides.Add(typeof(Question), "TheQuestion", attrs);

                return clsXMLSerialise.Serialise(this, overrides);
            }
            catch (Exception e)
            {
                if (_ExceptionHandlerDelegate != null)
                    _ExceptionHandlerDelegate(e);
            }
            return "error";
        }

        /// <summary>
        /// when the exam has finished this is called to serialize
        /// where we deserialize it we only grab the number correct
        /// WE DON'T need anything else because we are only interested
        /// in the marks (no need to serialize the answers also)
        /// </summary>
        public string GetSerialized()
        {
            try
            {
                return clsXMLSerialise.Serialise(this, null);
            }
            catch (Exception e)
            {
                if (_ExceptionHandlerDelegate != null)
                    _ExceptionHandlerDelegate(e);
            }
            return "error";
        }

        /// <summary>
        /// when deserialising we jut want to get number of correct
        /// so we don't bother about loading the answers and questions
        /// </summary>
        public void LoadSerialize(string strSerialized)
        {
            try
            {
                Exam exam = (clsXMLSerialise.DeSerialise<Exam>(strSerialized));

                _iCurrentNum = exam._iCurrentNum;

                _iNumCorrect = exam._iNumCorrect;

                _listQuestions = exam._listQuestions;
                _strExaminee = exam._strExaminee;
                _examType = exam._examType;
                _iExamDuration = exam._iExamDuration;
                _bExamComplete = exam._bExamComplete;
            }
            catch (Exception e)
            {
                if (_ExceptionHandlerDelegate != null)
                    _ExceptionHandlerDelegate(e);
            }
        }

        /// <summary>
        /// if the exam has been randomised the questions have to be in the correct 
        /// order so they are added via this function in the order they were generated.
        /// 
        /// if the exam is going to be the same no matter who runs it then 
        /// we read in the questions from the xml file in the correct order
        /// </summary>
        public void AddQuestion(Question q)
        {
            try
            {
                _listQuestions.Add(q);
            }
            catch (Exception e)
            {
                if (_ExceptionHandlerDelegate != null)
                    _ExceptionHandlerDelegate(e);
            }
        }

        public Question GetFirstQuestion()
        {
            try
            {
                _iCurrentNum = 0;
                return _listQuestions[0];
            }
            catch (Exception e)
            {
                if (_ExceptionHandlerDelegate != null)
                    _ExceptionHandlerDelegate(e);
                return null;
            }
        }

        public Question GetLastQuestion()
        {
            try
            {
                _iCurrentNum = _listQuestions.Count - 1;
                return _listQuestions[_iCurrentNum];
            }
            catch (Exception e)
            {
                if (_ExceptionHandlerDelegate != null)
                    _ExceptionHandlerDelegate(e);
                return null;
            }
        }

        public Question GetCurrentQuestion()
        {
            try
            {
                return _listQuestions[_iCurrentNum];
            }
            catch (Exception e)
            {
                if (_ExceptionHandlerDelegate != null)
                    _ExceptionHandlerDelegate(e);
                return null;
            }
        }

        /// <summary>
        /// get the previous question
        /// </summary>
        public Question GetPrevQuestion(bool bStart)
        {
            try
            {
                if (bStart)
                {
                    _iCurrentNum = _listQuestions.Count;
                }
                _iCurrentNum--;
                return _listQuestions[_iCurrentNum];
            }
            catch (Exception e)
            {
                if (_ExceptionHandlerDelegate != null)
                    _ExceptionHandlerDelegate(e);
                return null;
            }
        }

        /// <summary>
        /// get the next question
        /// </summary>
        public Question GetNextQuestion(bool bStart)
        {
            try
            {
                if (bStart)
                {
                    _iCurrentNum = -1;
                }
                _iCurrentNum++;
                return _listQuestions[_iCurrentNum];
            }
            catch (Exception e)
            {
                if (_ExceptionHandlerDelegate != null)
                    _ExceptionHandlerDelegate(e);
                return null;
            }
        }

        /*
        * mark the exam as a total of the correct questions where 1
        * question with 1 or more correct answers gets 1 point and 0 points otherwise.
        */
        private float PercentagePerQuestion()
        {
            try
            {
                foreach (Question q in _listQuestions)
                {
                    if (q.Pass)
                        _iNumPassed++;
                    else
                    {
                        // count all corrently selected answers, this includes 
                        // correct answers that  have been selected and incorrect 
                        // answers that have not been selected. 
                        // 
                        // this means we can count like the example below
                        // we have 5 possible answers
                        // 1 = correct
                        // 2 = correct
                        // 3 = incorrect
                        // 4 = incorrect
                        // 5 = incorrect
                        //
                        // if 1 and 2 are selected and 3,4 and 5 not selected this gets counted as 5
                        // so we have 5 out of 5 correct and thus 1 is added to the exam result.
                        int iNumCorrect = 0;
                        foreach (KeyValuePair<char, Answer> ans in q.PossibleAnswers)
                        {
                            Answer e = ans.Value;
                            if (e.IsCorrect && e.Selected)
                                iNumCorrect++;
                            else if ((e.IsCorrect == false) && (!e.Selected))
                                iNumCorrect++;
                        }
                        // have all these ticked correctly then update exam results
                        if (iNumCorrect == q.PossibleAnswers.Count)
                            _iNumCorrect++;
                    }
                }
                return ((float)_iNumCorrect / (float)_listQuestions.Count) * 100;
            }
            catch (Exception e)
            {
                if (_ExceptionHandlerDelegate != null)
                    _ExceptionHandlerDelegate(e);
                return 0;
            }
        }

        /*
        * mark the exam as a total of the correct answers to all question where 1
        * question with 2 correct answers gets 2 points etc.  
        * 
        */

        private float PercentagePerMark()
        {
            try
            {
                int iTotalMarksForExam = 0;
                foreach (Question q in _listQuestions)
                {
                    iTotalMarksForExam += q.TotalMarksForQuestion;
                    if (q.Pass)
                        _iNumPassed++;
                    else
                        _iNumCorrect += q.Mark();
                }
                return ((float)_iNumCorrect / (float)iTotalMarksForExam) * 100;
            }
            catch (Exception e)
            {
                if (_ExceptionHandlerDelegate != null)
                    _ExceptionHandlerDelegate(e);
                return 0;
            }
        }

        /// <summary>
        /// this is called at the end of the exam to get the 
        /// percentage results of the exam
        /// 
        /// the way this is done is based on the mark type for the
        /// exam as each mark type had different parameters.
        /// 
        /// per questions is a straight 1 point for 1 correctly answered
        /// 
        /// per mark is one point per correctly answered point of a question
        /// </summary>
        public float Mark()
        {
            try
            {
                _iNumCorrect = 0;
                _iNumPassed = 0;
                switch (_examType)
                {
                    case EExamType.EXAMTYPE_PERQUESTION:
                        return PercentagePerQuestion();
                    case EExamType.EXAMTYPE_PERMARK:
                        return PercentagePerMark();
                }
                throw new Exception("exam type not supported [" + _examType.ToString() + "]");
            }
            catch (Exception e)
            {
                if (_ExceptionHandlerDelegate != null)
                    _ExceptionHandlerDelegate(e);
                return 0;
            }
        }
    }
}
