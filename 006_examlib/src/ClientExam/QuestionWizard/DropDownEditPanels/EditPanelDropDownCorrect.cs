using System.Drawing;
using examdata.client.examProperties.answers;
using examlib.UserControls.DropDownUI;

namespace ClientExam.QuestionWizard.DropDownEditPanels
{
    /// <summary>The drop-down lists and their correct entries are edited in the answer control; this stage shows them and holds the marks.</summary>
    public class EditPanelDropDownCorrect : SuperEditPanel
    {
        private EditDropDownCtrl _ctrl;
        private readonly EditPanelGenericMark editPanelGenericMark1;

        public EditPanelDropDownCorrect()
        {
            editPanelGenericMark1 = new EditPanelGenericMark { Location = new Point(8, 8), Size = new Size(322, 64), Name = "editPanelGenericMark1" };
            Controls.Add(editPanelGenericMark1);
        }

        public void init(DropDown answer, EditDropDownCtrl ctrl)
        {
            base.init(answer, ctrl);
            editPanelGenericMark1.init(answer, ctrl);
            _ctrl = ctrl;
        }

        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Answers");
        }

        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("the text, the drop down lists and their correct answers");
        }

        public override void controlVisibleChanged()
        {
            if (Visible && _ctrl != null)
            {
                InfoLabelText(ClientShell.getLanguagePhrase("Type the text, click a drop down to edit its list and correct answer"));
                _ctrl.ViewOnly(AnswerView.Answers);
            }
        }
    }
}
