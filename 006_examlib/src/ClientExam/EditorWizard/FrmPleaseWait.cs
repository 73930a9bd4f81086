using System.Drawing;
using System.Windows.Forms;

namespace ClientExam.EditorWizard
{
    /// <summary>Shown while the designer's store loads from the server.</summary>
    public class FrmPleaseWait : Form
    {
        public FrmPleaseWait()
        {
            FormBorderStyle = FormBorderStyle.None;
            StartPosition = FormStartPosition.Manual;
            ShowInTaskbar = false;
            Size = new Size(240, 60);
            Controls.Add(new Label { Text = ClientShell.getLanguagePhrase("Please Wait..."), Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter });
        }
    }
}
