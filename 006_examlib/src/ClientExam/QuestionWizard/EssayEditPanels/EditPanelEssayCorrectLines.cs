using System;
using System.Drawing;
using System.Windows.Forms;
using examdata.client.examProperties.answers;
using examlib.UserControls.EssayUI;

namespace ClientExam.QuestionWizard.EssayEditPanels
{
    /// <summary>The keywords an essay is marked by (one a line), whether case counts, and the marks.</summary>
    public class EditPanelEssayCorrectLines : SuperEditPanel
    {
        private Essay _answer;
        private EditEssayCtrl _ctrl;
        private readonly TextBox txtKeywords;
        private readonly CheckBox chkIgnoreCase;
        private readonly EditPanelGenericMark editPanelGenericMark1;
        private bool progSetting;

        public EditPanelEssayCorrectLines()
        {
            txtKeywords = new TextBox { Multiline = true, ScrollBars = ScrollBars.Vertical, Location = new Point(8, 8), Size = new Size(200, 90), Name = "txtKeywords" };
            chkIgnoreCase = new CheckBox { AutoSize = true, Location = new Point(216, 8), Name = "chkIgnoreCase", Text = ClientShell.getLanguagePhrase("Ignore Case") };
            editPanelGenericMark1 = new EditPanelGenericMark { Location = new Point(216, 32), Size = new Size(322, 64), Name = "editPanelGenericMark1" };
            txtKeywords.TextChanged += txtKeywords_TextChanged;
            chkIgnoreCase.CheckedChanged += (s, e) => { if (!progSetting) { _answer.IgnoreCaseInKeywords = chkIgnoreCase.Checked; SaveOnly(); } };
            Controls.Add(txtKeywords);
            Controls.Add(chkIgnoreCase);
            Controls.Add(editPanelGenericMark1);
        }

        public void init(Essay answer, EditEssayCtrl ctrl)
        {
            base.init(answer, ctrl);
            editPanelGenericMark1.init(answer, ctrl);
            _answer = answer;
            _ctrl = ctrl;
            progSetting = true;
            txtKeywords.Lines = answer.CorrectAnswers.ToArray();
            chkIgnoreCase.Checked = answer.IgnoreCaseInKeywords;
            progSetting = false;
        }

        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Keywords");
        }

        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("the keywords the answer is marked by");
        }

        public override void controlVisibleChanged()
        {
            if (Visible && _ctrl != null)
            {
                InfoLabelText(ClientShell.getLanguagePhrase("Type the keywords, one a line"));
                _ctrl.ViewOnly(AnswerView.Keywords);
            }
        }

        private void txtKeywords_TextChanged(object sender, EventArgs e)
        {
            if (progSetting || _answer == null) return;
            foreach (string old in _answer.CorrectAnswers.ToArray())
                _answer.removeCorrectAnswer(old);
            foreach (string line in txtKeywords.Lines)
                if (line.Trim().Length > 0) _answer.addCorrectAnswer(line.Trim());
            SaveOnly();
        }
    }
}
