using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using ClientExam.Properties;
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

        /// <summary>Row i of the scrolling area: a text box with an item's text and the item's remove button, both tagged with tag.</summary>
        protected Control[] ItemRow(int i, string text, object tag, EventHandler textChanged, EventHandler remove)
        {
            var txt = new TextBox { Location = new Point(8 + scrollPnl.AutoScrollPosition.X, 3 + i * 30 + scrollPnl.AutoScrollPosition.Y), Size = new Size(200, 24), Text = text, Tag = tag, Name = "txt" + i };
            txt.TextChanged += textChanged;
            var rem = new ButtonX { ColorTable = eButtonColor.Flat, Size = new Size(24, 24), Location = new Point(txt.Right + 3, txt.Top), Image = Resources.DeleteImage, Tag = tag, Name = "rem" + i };
            rem.Click += remove;
            return new Control[] { txt, rem };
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
