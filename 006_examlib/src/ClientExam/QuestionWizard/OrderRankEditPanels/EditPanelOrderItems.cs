using System;
using System.Collections.Generic;
using System.Windows.Forms;
using ClientExam.QuestionEditors.OrderRankUI;
using examdata.client.examProperties.answers;

namespace ClientExam.QuestionWizard.OrderRankEditPanels
{
    /// <summary>Add, name and remove the items to be put in order.</summary>
    public class EditPanelOrderItems : EditPanelGenericAddAndScroll
    {
        private readonly EditOrderRankCtrl _ctrl;
        private readonly OrderRank _answer;

        public EditPanelOrderItems(OrderRank answer, EditOrderRankCtrl ctrl) : base(answer, ctrl)
        {
            _ctrl = ctrl;
            _answer = answer;
            btnAdd.Text = ClientShell.getLanguagePhrase("Add Item");
            InitControls();
        }

        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Add Items");
        }

        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("Add and Edit Items");
        }

        public override void controlVisibleChanged()
        {
            if (Visible)
            {
                InfoLabelText(ClientShell.getLanguagePhrase("Add all the items to be put in order"));
                _ctrl.ViewOnly(AnswerView.Items);
            }
        }

        protected override void btnAdd_Click(object sender, EventArgs e)
        {
            int next = _answer.AnswerCount;
            _answer.addAnswer(new Item(_answer.massStore, string.Format("{0}", next + 1), uint.MaxValue), next);
            RecalcSaveAndReDrawAnswer();
            InitControls();
        }

        protected override List<Control> generateControls()
        {
            var list = new List<Control>();
            for (int i = 0; i < _answer.AnswerCount; i++)
            {
                list.AddRange(ItemRow(i, _answer.getAnswer(i).Text, i, txt_TextChanged, btnRemove_Click));
            }
            return list;
        }

        private void txt_TextChanged(object sender, EventArgs e)
        {
            var txt = (TextBox)sender;
            _answer.getAnswer((int)txt.Tag).Text = txt.Text;
            saveAndReDisplayAnswer();
        }

        private void btnRemove_Click(object sender, EventArgs e)
        {
            _answer.removeAnswer((int)((Control)sender).Tag);
            RecalcSaveAndReDrawAnswer();
            InitControls();
        }
    }
}
