using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using examdata.client.examProperties;
using examlib.UserControls;

namespace ClientExam.QuestionWizard
{
    /// <summary>An edit panel with an Add button and a scrolling area of one control set per answer item.</summary>
    public class EditPanelGenericAddAndScroll : SuperEditPanel
    {
        protected ButtonX btnAdd;
        protected Panel scrollPnl;

        public EditPanelGenericAddAndScroll()
        {
            btnAdd = new ButtonX
            {
                ColorTable = eButtonColor.Flat,
                Location = new Point(8, 3),
                Size = new Size(80, 64),
                Name = "btnAdd",
                Text = ClientShell.getLanguagePhrase("Add")
            };
            scrollPnl = new Panel
            {
                AutoScroll = true,
                Location = new Point(btnAdd.Right + 4, 0),
                Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right,
                Name = "scrollPnl"
            };
            scrollPnl.Size = new Size(Width - scrollPnl.Left, Height);
            btnAdd.Click += btnAdd_Click;
            Controls.Add(btnAdd);
            Controls.Add(scrollPnl);
        }

        public EditPanelGenericAddAndScroll(AnswerDetail answer, CustomUserControl ctrl) : this()
        {
            init(answer, ctrl);
        }

        protected virtual void btnAdd_Click(object sender, EventArgs e)
        {
        }

        protected virtual List<Control> generateControls()
        {
            return new List<Control>();
        }

        protected void InitControls()
        {
            scrollPnl.SuspendLayout();
            scrollPnl.Controls.Clear();
            scrollPnl.Controls.AddRange(generateControls().ToArray());
            scrollPnl.ResumeLayout();
        }
    }
}
