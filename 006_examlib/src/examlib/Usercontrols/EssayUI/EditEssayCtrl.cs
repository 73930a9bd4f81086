/*
 * Essay control used while editing a question: every edit the user makes to the text is copied
 * into the answer, and the question is stored again at once. ViewOnly makes the text read-only for
 * the keyword view and editable for the template view. The control supplies two edit panels, a
 * correct-lines panel and an answer-skeleton panel.
 */
using ClientExam.QuestionWizard.EssayEditPanels;
using examdata;
using System;
using ClientExam.QuestionWizard;

namespace examlib.UserControls.EssayUI
{
    public class EditEssayCtrl : EssayControl, IEditMode
    {
        public EditEssayCtrl()
        {
            AddHandlers();
        }

        #region event handlers
        private void AddHandlers()
        {
            // This handler runs alongside the base control's own TextChanged handler. Both check
            // progChange, so text set by code during display is not saved.
            this.EssayTextBox.TextChanged += new System.EventHandler(this.EssayTextBox_TextChanged);
        }

        private void EssayTextBox_TextChanged(object sender, System.EventArgs e)
        {
            if (!progChange)
            { // only save if this is pressed by the user and not the software
                // Unlike the base handler, this one does not check LockedNoMoreAnswers, and it
                // stores the whole question after each change.
                _answer.UserText = EssayTextBox.Text;
                ItemUpdate();
            }
        }
        #endregion

        internal void ViewOnly(AnswerView val)
        {
            // Any other view value leaves the read-only state as it is.
            switch (val)
            {
                case AnswerView.Keywords:
                    {
                        this.EssayTextBox.ReadOnly = true;
                        break;
                    }
                case AnswerView.Template:
                    {
                        this.EssayTextBox.ReadOnly = false;
                        break;
                    }
            }
        }

        private void RemoveHandlers()
        {
            // Removing with a new delegate instance works because delegates compare equal when
            // their target and method match.
            this.EssayTextBox.TextChanged -= new System.EventHandler(this.EssayTextBox_TextChanged);
        }

        #region IEditMode Members
        SuperEditPanel[] IEditMode.GetEditPanels()
        {
            EditPanelEssayCorrectLines edit = new EditPanelEssayCorrectLines();
            edit.init(_answer, this);            
            // The panels are returned in a fixed order: correct lines first, then the answer
            // skeleton.
            SuperEditPanel[] ret = new SuperEditPanel[2] { edit, new EditPanelEssayAnswerSkeleten(_answer, this) };
            return ret;
        }
        #endregion

        protected override void ControlShutDown()
        {
        }

        void ItemUpdate()
        {
            _question.updateMeInStore();
        }
    }

}
