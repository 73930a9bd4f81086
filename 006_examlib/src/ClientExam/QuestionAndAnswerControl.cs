using System;
using System.Drawing;
using System.Windows.Forms;
using ClientExam.QuestionEditors.QuestionUI;
using ClientExam.QuestionWizard;
using ExamClient.UserControls;
using examdata.client.examProperties;
using examlib.UserControls;

namespace ClientExam
{
    /// <summary>
    /// A question and its answer control, one above the other. In edit mode the question text is editable
    /// and the answer control is the editor version that ControlManager picks for the answer type.
    /// </summary>
    public class QuestionAndAnswerControl : UserControl
    {
        private readonly bool _editMode;
        private Question _question;
        public QuestionDisplay questionControl;
        private CustomUserControl answerControl;
        private readonly Panel answerPanel;

        public QuestionAndAnswerControl(bool editMode)
        {
            _editMode = editMode;
            DoubleBuffered = true;
            questionControl = editMode ? new EQuestionDisplay() : new QuestionDisplay();
            questionControl.Dock = DockStyle.Top;
            questionControl.Height = 120;
            answerPanel = new Panel { Dock = DockStyle.Fill, AutoScroll = true, Name = "answerPanel" };
            answerPanel.Scroll += (s, e) => { if (answerControl != null) answerControl.OnScroll(s, e); };
            Controls.Add(answerPanel);
            Controls.Add(questionControl);
            _ = Handle;
        }

        public Question QuestionToDisplay
        {
            get { return _question; }
            set
            {
                _question = value;
                if (value == null) return;
                questionControl.QuestionToDisplay = value;
                if (answerControl != null)
                {
                    answerControl.LayoutAnswerControl -= answerControl_LayoutAnswerControl;
                    answerControl.ShutDown();
                    answerPanel.Controls.Remove(answerControl);
                    answerControl.Dispose();
                }
                answerControl = _editMode ? ControlManager.GetEditControl(value.answerDetail, this) : ControlManager.GetControl(value.answerDetail, this);
                if (answerControl != null)
                {
                    answerControl.setParent(this);
                    answerControl.Location = new Point(0, 0);
                    answerControl.LayoutAnswerControl += answerControl_LayoutAnswerControl;
                    answerPanel.Controls.Add(answerControl);
                    answerControl.QuestionToDisplay = value;
                }
            }
        }

        /// <summary>The answer control that shows (and takes) the student's answer.</summary>
        public CustomUserControl AnswerControl
        {
            get { return answerControl; }
        }

        public int WidthAnswer
        {
            get { return answerPanel.ClientSize.Width; }
        }

        public int HeightAnswer
        {
            get { return answerPanel.ClientSize.Height; }
        }

        private void answerControl_LayoutAnswerControl(object sender, EventArgs e)
        {
            if (answerControl == null) return;
            int left = Math.Max(0, (answerPanel.ClientSize.Width - answerControl.Width) / 2);
            answerControl.Location = new Point(left + answerPanel.AutoScrollPosition.X, answerPanel.AutoScrollPosition.Y);
        }

        public SuperEditPanel[] GetEditPanels()
        {
            IEditMode edit = answerControl as IEditMode;
            return edit == null ? null : edit.GetEditPanels();
        }

        public void AnswerDisplay()
        {
            if (answerControl != null) answerControl.Display();
        }

        public void showOnlyQuestion()
        {
            questionControl.Visible = true;
            questionControl.Dock = DockStyle.Fill;
            answerPanel.Visible = false;
        }

        public void showOnlyAnswer()
        {
            questionControl.Visible = false;
            answerPanel.Visible = true;
            AnswerDisplay();
        }

        public void lockDisplayForMarking(bool lockDisplay)
        {
            if (answerControl != null) answerControl.lockDisplayforMarking(lockDisplay);
        }

        public void LockAnswer()
        {
            if (answerControl != null) answerControl.LockAnswer();
        }

        public string HowTo()
        {
            return answerControl == null ? string.Empty : answerControl.HowToStr();
        }

        public void ControlShutDown()
        {
            questionControl.ControlShutDown();
            if (answerControl != null) answerControl.ShutDown();
        }
    }
}
