using System;
using System.Drawing;
using System.Windows.Forms;
using ClientExam;
using DevComponents.DotNetBar;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using examlib.Usercontrols;

namespace examlib.UserControls.AttachmentUI
{
    /// <summary>The "attach a file" answer: the student attaches a file (and a comment) as the answer.</summary>
    public class AttachmentControl : CustomUserControl
    {
        protected Attachment _answer;
        protected ButtonX btnAttach;
        protected ButtonX btnOpen;
        protected Label lblFile;
        protected TextBox txtComment;

        public AttachmentControl()
        {
            btnAttach = new ButtonX { ColorTable = eButtonColor.Flat, Location = new Point(8, 8), Size = new Size(120, 32), Name = "btnAttach", Text = ClientShell.getLanguagePhrase("Add Attachment") };
            btnOpen = new ButtonX { ColorTable = eButtonColor.Flat, Location = new Point(136, 8), Size = new Size(80, 32), Name = "btnOpen", Text = ClientShell.getLanguagePhrase("Open") };
            lblFile = new Label { AutoSize = true, Location = new Point(8, 48), Name = "lblFile" };
            txtComment = new TextBox { Multiline = true, Location = new Point(8, 72), Size = new Size(300, 80), Name = "txtComment" };
            btnAttach.Click += btnAttach_Click;
            btnOpen.Click += (s, e) => { if (_answer != null && _answer.attachment != null) DrawingUtils.RunOrSaveFile(this, _answer.attachment); };
            txtComment.TextChanged += (s, e) => { if (_answer != null && !LockedNoMoreAnswers) _answer.comment = txtComment.Text; };
            Controls.AddRange(new Control[] { btnAttach, btnOpen, lblFile, txtComment });
            Size = new Size(320, 160);
        }

        internal override string HowToStr()
        {
            return ClientShell.getLanguagePhrase("Click to add an attachment");
        }

        protected override void setQuestionToDisplay(Question value)
        {
            if (value != null && value.answerDetail is Attachment)
            {
                _question = value;
                _answer = (Attachment)value.answerDetail;
                Display();
            }
        }

        protected override void DisplayControl()
        {
            lblFile.Text = _answer.attachment == null ? string.Empty : _answer.attachment.FileName;
            btnOpen.Enabled = _answer.attachment != null;
            btnAttach.Enabled = !LockedNoMoreAnswers;
            txtComment.ReadOnly = LockedNoMoreAnswers;
            if (txtComment.Text != (_answer.comment ?? string.Empty)) txtComment.Text = _answer.comment ?? string.Empty;
            OnLayoutAnswerControl(this, EventArgs.Empty);
        }

        internal override void lockDisplayforMarking(bool lockDisplay)
        {
            btnAttach.Enabled = !lockDisplay;
            txtComment.ReadOnly = lockDisplay;
        }

        protected virtual void btnAttach_Click(object sender, EventArgs e)
        {
            using (var dlg = new OpenFileDialog())
            {
                if (dlg.ShowDialog(this) == DialogResult.OK)
                {
                    _answer.attachment = AttachmentItem.GetSoloAttachItem(AttachmentType.ANY, dlg.FileName);
                    Display();
                }
            }
        }
    }

    /// <summary>The designer's version: the answer needs no setup beyond its background.</summary>
    public class EditAttachmentCtrl : AttachmentControl, IEditMode
    {
        public EditAttachmentCtrl()
        {
            btnAttach.Enabled = false;
        }

        protected override void btnAttach_Click(object sender, EventArgs e)
        {
        }

        ClientExam.QuestionWizard.SuperEditPanel[] IEditMode.GetEditPanels()
        {
            return new ClientExam.QuestionWizard.SuperEditPanel[] { new ClientExam.QuestionWizard.EditPanelGenericBackImg(_answer, this) };
        }
    }
}
