using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using ClientExam.Properties;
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
            if (count + _answer.Answers.Count + _answer.UserAnswers.Count <= 70)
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
                var txt = new TextBox { Location = new Point(8 + scrollPnl.AutoScrollPosition.X, 3 + i * 30 + scrollPnl.AutoScrollPosition.Y), Size = new Size(200, 24), Text = item.Text, Tag = item, Name = "txt" + i };
                txt.TextChanged += (s, e) => { ((ItemLocation)txt.Tag).Text = txt.Text; saveAndReDisplayAnswer(); };
                var rem = new ButtonX { ColorTable = eButtonColor.Flat, Size = new Size(24, 24), Location = new Point(txt.Right + 3, txt.Top), Image = Resources.DeleteImage, Tag = item, Name = "rem" + i };
                rem.Click += (s, e) => removeStoryItem((ItemLocation)rem.Tag);
                list.Add(txt);
                list.Add(rem);
            }
            return list;
        }
    }
}
