using System;
using System.Windows.Forms;
using examdata.client.examProperties;
using examlib.UserControls;

namespace ClientExam.QuestionWizard
{
    /// <summary>
    /// Base of the answer edit panels of the question wizard: one stage each, showing its blurb on the
    /// wizard's buttons, saving the answer to the store and asking the wizard to redraw the question.
    /// </summary>
    public class SuperEditPanel : UserControl
    {
        protected AnswerDetail _answerDetail;
        protected CustomUserControl _editCtrl;

        public event EventHandler ReDisplayEntireQuestion;
        public event EventHandler setInfoLabelText;

        public SuperEditPanel()
        {
            VisibleChanged += (s, e) => controlVisibleChanged();
        }

        public void init(AnswerDetail answer, CustomUserControl ctrl)
        {
            _answerDetail = answer;
            _editCtrl = ctrl;
        }

        public virtual string blurb()
        {
            return string.Empty;
        }

        public virtual string ToolTipBlurb()
        {
            return string.Empty;
        }

        public virtual void controlVisibleChanged()
        {
        }

        protected void InfoLabelText(string text)
        {
            if (setInfoLabelText != null) setInfoLabelText(text, EventArgs.Empty);
        }

        protected void SaveOnly()
        {
            if (_answerDetail != null) _answerDetail.updateMeInStore();
        }

        protected void redisplayAnswer()
        {
            if (_editCtrl != null) _editCtrl.Display();
        }

        protected void saveAndReDisplayAnswer()
        {
            SaveOnly();
            redisplayAnswer();
        }

        protected void RecalcSaveAndReDrawAnswer()
        {
            if (_editCtrl != null) _editCtrl.calcMinSize();
            SaveOnly();
            if (ReDisplayEntireQuestion != null) ReDisplayEntireQuestion(this, EventArgs.Empty);
            else redisplayAnswer();
        }
    }
}
