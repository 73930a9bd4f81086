using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using ClientExam.QuestionEditors.DragDropUI;
using examdata;
using examdata.client.examProperties.answers;

namespace ClientExam.QuestionWizard.DragDropEditPanels
{
    /// <summary>The storyboard: fixed labels placed on the answer that the student cannot move.</summary>
    public class EditPanelDragDropStory : EditPanelGenericAddAndScroll
    {
        private readonly EditDragDropCtrl _ctrl;
        private readonly DragDrop _answer;

        public EditPanelDragDropStory(DragDrop answer, EditDragDropCtrl ctrl) : base(answer, ctrl)
        {
            _ctrl = ctrl;
            _answer = answer;
            btnAdd.Text = ClientShell.getLanguagePhrase("Add Label");
            InitControls();
        }

        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Storyboard");
        }

        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("fixed labels on the answer");
        }

        public override void controlVisibleChanged()
        {
            if (Visible)
            {
                InfoLabelText(ClientShell.getLanguagePhrase("Add fixed labels and drag them into place"));
                _ctrl.ViewOnly(AnswerView.Fixed);
            }
        }

        protected override void btnAdd_Click(object sender, EventArgs e)
        {
            int count = _answer.Storyboard.Count;
            if (count + _answer.Answers.Count + _answer.UserAnswers.Count <= StaticValues.MaxItems)
            {
                _answer.addStoryboard(new ItemLocation(_answer.massStore, new Point(0, 0), StaticValues.ItemMinSize, string.Format("{0} {1}", ClientShell.getLanguagePhrase("Label"), count + 1), uint.MaxValue), count);
                RecalcSaveAndReDrawAnswer();
                InitControls();
            }
        }

        internal void removeStoryItem(ItemLocation il)
        {
            _answer.removeStoryBoard(il);
            RecalcSaveAndReDrawAnswer();
            InitControls();
        }

        protected override List<Control> generateControls()
        {
            var list = new List<Control>();
            for (int i = 0; i < _answer.Storyboard.Count; i++)
            {
                ItemLocation item = _answer.Storyboard[i];
                list.AddRange(ItemRow(i, item.Text, item, (s, e) => { item.Text = ((TextBox)s).Text; saveAndReDisplayAnswer(); }, (s, e) => removeStoryItem(item)));
            }
            return list;
        }
    }
}
