using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using ClientExam.Properties;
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
                var txt = new TextBox { Location = new Point(8 + scrollPnl.AutoScrollPosition.X, 3 + i * 30 + scrollPnl.AutoScrollPosition.Y), Size = new Size(200, 24), Text = _answer.getAnswer(i).Text, Tag = i, Name = "txt" + i };
                txt.TextChanged += txt_TextChanged;
                var rem = new ButtonX { ColorTable = eButtonColor.Flat, Size = new Size(24, 24), Location = new Point(txt.Right + 3, txt.Top), Image = Resources.DeleteImage, Tag = i, Name = "rem" + i };
                rem.Click += btnRemove_Click;
                list.Add(txt);
                list.Add(rem);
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
