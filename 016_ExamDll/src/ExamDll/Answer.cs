/*
 * Holds one answer option for a question: its text, whether it is a right answer, and whether the
 * examinee selected it.
 */
namespace ExamDll
{
    public class Answer
    {
        private string _strAnswer;
        /// <summary>
        /// Both flags start false, so a new option counts as wrong and unpicked until set.
        /// </summary>
        private bool _bIsCorrect = false;
        private bool _bSelected = false;

        public string TheAnswer
        {
            get { return _strAnswer; }
            set { _strAnswer = value; }
        }

        public bool IsCorrect
        {
            get { return _bIsCorrect; }
            set { _bIsCorrect = value; }
        }

        public bool Selected
        {
            get { return _bSelected; }
            set { _bSelected = value; }
        }

        public Answer()
        {
        }

        public Answer(string s, bool b)
        {
            _strAnswer = s;
            _bIsCorrect = b;
        }
    }
}
