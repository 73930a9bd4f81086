using System;
using System.Drawing;
using System.Windows.Forms;
using ClientExam.QuestionEditors.OrderRankUI;
using examdata.client.examProperties.answers;

namespace ClientExam.QuestionWizard.OrderRankEditPanels
{
    /// <summary>The order the student first sees: dragged by hand, or shuffled for each student.</summary>
    public class EditPanelOrderStartOrder : SuperEditPanel
    {
        private readonly EditOrderRankCtrl _ctrl;
        private readonly OrderRank _answer;
        private readonly CheckBox chkRandom;

        public EditPanelOrderStartOrder(OrderRank answer, EditOrderRankCtrl ctrl)
        {
            init(answer, ctrl);
            _ctrl = ctrl;
            _answer = answer;
            chkRandom = new CheckBox { AutoSize = true, Location = new Point(8, 8), Name = "chkRandom", Text = ClientShell.getLanguagePhrase("Randomise the start order for each student"), Checked = answer.RandomizeAtStart };
            chkRandom.CheckedChanged += (s, e) => { _answer.RandomizeAtStart = chkRandom.Checked; SaveOnly(); };
            Controls.Add(chkRandom);
        }

        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Start Order");
        }

        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("the order the student starts with");
        }

        public override void controlVisibleChanged()
        {
            if (Visible)
            {
                InfoLabelText(ClientShell.getLanguagePhrase("Start Order") + " - " + ClientShell.getLanguagePhrase("Drag an answer up or down to re-order them"));
                _ctrl.ViewOnly(AnswerView.StartOrder);
            }
        }
    }
}
