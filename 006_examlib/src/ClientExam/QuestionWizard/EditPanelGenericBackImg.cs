using System;
using System.Drawing;
using DevComponents.DotNetBar;
using examdata.client.examProperties;
using examlib.UserControls;

namespace ClientExam.QuestionWizard
{
    /// <summary>The last stage of most answer types: pick or remove the answer's background image.</summary>
    public class EditPanelGenericBackImg : SuperEditPanel
    {
        private readonly ButtonX btnSetImage;
        private readonly ButtonX btnRemoveImage;

        public EditPanelGenericBackImg(AnswerDetail answer, CustomUserControl ctrl)
        {
            init(answer, ctrl);
            btnSetImage = new ButtonX { ColorTable = eButtonColor.Flat, Location = new Point(8, 8), Size = new Size(120, 32), Name = "btnSetImage", Text = ClientShell.getLanguagePhrase("Add Background Image") };
            btnRemoveImage = new ButtonX { ColorTable = eButtonColor.Flat, Location = new Point(136, 8), Size = new Size(120, 32), Name = "btnRemoveImage", Text = ClientShell.getLanguagePhrase("Remove") };
            btnSetImage.Click += btnSetImage_Click;
            btnRemoveImage.Click += btnRemoveImage_Click;
            Controls.Add(btnSetImage);
            Controls.Add(btnRemoveImage);
        }

        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Background Image");
        }

        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("set a background image for the answer");
        }

        public override void controlVisibleChanged()
        {
            if (Visible)
            {
                InfoLabelText(ClientShell.getLanguagePhrase("Add Background Image"));
                if (_editCtrl != null) _editCtrl.showPanelForBackground();
            }
        }

        private void btnSetImage_Click(object sender, EventArgs e)
        {
            var selDialog = new examlib.UserControls.EditAttachSelectDialog(this, _answerDetail.massStore, examdata.client.examProperties.AttachmentType.IMAGE);
            if (selDialog.ShowDialog(this) == System.Windows.Forms.DialogResult.OK)
            {
                _answerDetail.setBackgroundImage(selDialog.FileID);
                RecalcSaveAndReDrawAnswer();
            }
        }

        private void btnRemoveImage_Click(object sender, EventArgs e)
        {
            _answerDetail.setBackgroundImage(uint.MaxValue);
            RecalcSaveAndReDrawAnswer();
        }
    }
}
