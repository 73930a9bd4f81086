using System.Drawing;
using System.Windows.Forms;

namespace ClientExam
{
    public enum MessageResult
    {
        Cancel = 0,
        btnReturn1 = 1,
        btnReturn2 = 2,
        BTN1 = btnReturn1,
        BTN2 = btnReturn2
    }

    /// <summary>A message box whose two buttons carry the caller's own words, optionally with Cancel.</summary>
    public class MessageBox2Btns : Form
    {
        private MessageResult result = MessageResult.Cancel;

        private MessageBox2Btns(string text, string caption, string btn1, string btn2, bool showCancel)
        {
            Text = caption;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            StartPosition = FormStartPosition.CenterParent;
            ClientSize = new Size(360, 130);
            var lbl = new Label { Text = text, Location = new Point(12, 12), Size = new Size(336, 60) };
            var flow = new FlowLayoutPanel { Dock = DockStyle.Bottom, Height = 40, FlowDirection = FlowDirection.RightToLeft };
            if (showCancel)
                flow.Controls.Add(MakeButton(ClientShell.getLanguagePhrase("Cancel"), MessageResult.Cancel));
            flow.Controls.Add(MakeButton(btn2, MessageResult.btnReturn2));
            flow.Controls.Add(MakeButton(btn1, MessageResult.btnReturn1));
            Controls.Add(lbl);
            Controls.Add(flow);
        }

        private Button MakeButton(string text, MessageResult r)
        {
            var b = new Button { Text = text, AutoSize = true, Name = "btn" + r };
            b.Click += (s, e) => { result = r; DialogResult = DialogResult.OK; Close(); };
            return b;
        }

        public static MessageResult Show(IWin32Window owner, string text, string caption, string btn1, string btn2, bool showCancel)
        {
            using (var f = new MessageBox2Btns(text, caption, btn1, btn2, showCancel))
            {
                f.ShowDialog(owner);
                return f.result;
            }
        }
    }
}
