using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using ClientExam;
using DevComponents.DotNetBar;
using examdata;
using examdata.client.examProperties;

namespace examlib.UserControls
{
    /// <summary>
    /// Shows a question's text, and a button that opens the list of its attachments (FileControl).
    /// The designer's EQuestionDisplay and the printout build on it.
    /// </summary>
    public class QuestionDisplay : UserControl
    {
        protected delegate void delDisplayAttach(List<AttachmentItem> listAttach);

        private Question _question;
        protected Panel questionPanel;
        protected Panel pnlQuestionTxt;
        protected Label QuestionTextLabel;
        protected ButtonX btnFile;
        protected QuestionUI.FileControl fileDisplay;
        protected bool btnFileChecked;

        public QuestionDisplay()
        {
            questionPanel = new Panel { Name = "questionPanel", Dock = DockStyle.Fill };
            pnlQuestionTxt = new Panel { Name = "pnlQuestionTxt", Location = new Point(8, 8), Size = new Size(200, 100) };
            QuestionTextLabel = new Label { Name = "QuestionTextLabel", Dock = DockStyle.Fill, ForeColor = Theme.ForeColour, Font = new Font("Microsoft Sans Serif", 12F) };
            btnFile = new ButtonX { Name = "btnFile", Size = new Size(48, 48), Visible = false, ColorTable = eButtonColor.Flat };
            fileDisplay = new QuestionUI.FileControl { Name = "fileDisplay", Visible = false, Dock = DockStyle.Bottom };
            btnFile.MouseUp += btnFile_MouseUp;
            pnlQuestionTxt.Controls.Add(QuestionTextLabel);
            questionPanel.Controls.Add(pnlQuestionTxt);
            questionPanel.Controls.Add(btnFile);
            Controls.Add(questionPanel);
            Controls.Add(fileDisplay);
            Size = new Size(400, 120);
        }

        public Question QuestionToDisplay
        {
            get { return _question; }
            set
            {
                _question = value;
                if (value != null) Display();
            }
        }

        public virtual void Display()
        {
            if (_question == null)
            {
                QuestionTextLabel.Text = string.Empty;
                return;
            }
            hideFileControl();
            bool hasAttach = _question.questionDetail.getNumOfAttachments() > 0;
            int buttonWidth = getButtonWidth(hasAttach);
            pnlQuestionTxt.Size = new Size(Math.Max(0, questionPanel.Width - 8 - buttonWidth), Math.Max(0, questionPanel.Height - 16));
            pnlQuestionTxt.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            QuestionTextLabel.Text = _question.questionDetail.text;
            btnFile.Location = new Point(questionPanel.Width - buttonWidth + 8, 8);
            btnFile.Visible = hasAttach;
            btnFile.Enabled = false;
            if (hasAttach)
                System.Threading.ThreadPool.QueueUserWorkItem(getAttachlistThreaded);
        }

        protected int getButtonWidth(bool hasAttach)
        {
            return hasAttach ? btnFile.Width + 16 : 0;
        }

        protected void hideFileControl()
        {
            btnFileChecked = false;
            fileDisplay.Visible = false;
        }

        protected void getAttachlistThreaded(object state)
        {
            Question q = _question;
            if (q == null) return;
            List<AttachmentItem> list = q.questionDetail.getAttachmentlist() ?? new List<AttachmentItem>();
            if (!IsDisposed && IsHandleCreated) DisplayAttach(list);
        }

        protected virtual void DisplayAttach(List<AttachmentItem> listAttach)
        {
            if (InvokeRequired)
            {
                BeginInvoke(new delDisplayAttach(DisplayAttach), new object[] { listAttach });
                return;
            }
            if (IsDisposed) return;
            btnFile.Visible = listAttach.Count > 0;
            btnFile.Enabled = listAttach.Count > 0;
        }

        protected virtual void btnFile_MouseUp(object sender, MouseEventArgs e)
        {
            btnFileChecked = !btnFileChecked;
            if (btnFileChecked)
                fileDisplay.setFiles(_question);
            fileDisplay.Visible = btnFileChecked;
        }

        public void ControlShutDown()
        {
            fileDisplay.ControlShutDown();
        }
    }
}
