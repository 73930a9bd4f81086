using System;
using System.Drawing;
using System.Windows.Forms;
using examdata.client.examProperties;
using examlib.UserControls;

namespace ClientExam.QuestionWizard
{
    /// <summary>The marks part of a "correct answers" stage: marks per correct item, or marking by hand later.</summary>
    public class EditPanelGenericMark : SuperEditPanel
    {
        private readonly Label lblMarks;
        private readonly NumericUpDown numMarks;
        private readonly CheckBox chkMarkLater;
        private bool progSetting;

        public EditPanelGenericMark()
        {
            lblMarks = new Label { AutoSize = true, Location = new Point(0, 6), Text = ClientShell.getLanguagePhrase("Marks per correct answer") };
            numMarks = new NumericUpDown { Location = new Point(200, 3), Size = new Size(50, 20), Minimum = 0, Maximum = 100, Name = "numMarks" };
            chkMarkLater = new CheckBox { AutoSize = true, Location = new Point(0, 34), Text = ClientShell.getLanguagePhrase("Mark Later"), Name = "chkMarkLater" };
            numMarks.ValueChanged += numMarks_ValueChanged;
            chkMarkLater.CheckedChanged += chkMarkLater_CheckedChanged;
            Controls.Add(lblMarks);
            Controls.Add(numMarks);
            Controls.Add(chkMarkLater);
        }

        public new void init(AnswerDetail answer, CustomUserControl ctrl)
        {
            base.init(answer, ctrl);
            progSetting = true;
            numMarks.Value = Math.Max(numMarks.Minimum, Math.Min(numMarks.Maximum, answer.MarksPerItem));
            chkMarkLater.Checked = answer.MarkLater;
            numMarks.Enabled = !answer.MarkLater;
            progSetting = false;
        }

        private void numMarks_ValueChanged(object sender, EventArgs e)
        {
            if (progSetting || _answerDetail == null) return;
            _answerDetail.MarksPerItem = (int)numMarks.Value;
            SaveOnly();
        }

        private void chkMarkLater_CheckedChanged(object sender, EventArgs e)
        {
            if (progSetting || _answerDetail == null) return;
            _answerDetail.MarkLater = chkMarkLater.Checked;
            numMarks.Enabled = !chkMarkLater.Checked;
            SaveOnly();
        }
    }
}
