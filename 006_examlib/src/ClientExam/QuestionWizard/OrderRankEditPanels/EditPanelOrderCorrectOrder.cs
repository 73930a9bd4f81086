using System.Drawing;
using ClientExam.QuestionEditors.OrderRankUI;
using examdata.client.examProperties.answers;

namespace ClientExam.QuestionWizard.OrderRankEditPanels
{
    /// <summary>The correct order (dragged in the answer control) and its marks.</summary>
    public class EditPanelOrderCorrectOrder : SuperEditPanel
    {
        private EditOrderRankCtrl _ctrl;
        private readonly EditPanelGenericMark editPanelGenericMark1;

        public EditPanelOrderCorrectOrder()
        {
            editPanelGenericMark1 = new EditPanelGenericMark { Location = new Point(8, 8), Size = new Size(322, 64), Name = "editPanelGenericMark1" };
            Controls.Add(editPanelGenericMark1);
        }

        public void init(OrderRank answer, EditOrderRankCtrl ctrl)
        {
            base.init(answer, ctrl);
            editPanelGenericMark1.init(answer, ctrl);
            _ctrl = ctrl;
        }

        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Correct Order");
        }

        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("setting the correct order");
        }

        public override void controlVisibleChanged()
        {
            if (Visible && _ctrl != null)
            {
                InfoLabelText(ClientShell.getLanguagePhrase("Drag the items into the correct order"));
                _ctrl.ViewOnly(AnswerView.Correct);
            }
        }
    }
}
