using System;
using System.Drawing;
using System.Windows.Forms;

namespace LanviRo
{
    /// <summary>
    /// One contact in the Confide lists: picture, name and description with a tick. A click anywhere on it
    /// toggles the tick and raises checkChanged; setChecked changes the tick without raising it. A new
    /// display starts ticked.
    /// </summary>
    public class SharpContactDisplay : UserControl
    {
        public Label lblImg;
        public Label lblName;
        public Label lblDesc;
        private CheckBox chkSelected;
        private bool _checked = true;

        public event EventHandler checkChanged;

        public SharpContactDisplay()
        {
            chkSelected = new CheckBox { AutoCheck = false, Checked = true, Location = new Point(6, 30), Size = new Size(18, 18) };
            lblImg = new Label { Location = new Point(28, 4), Size = new Size(70, 70), ImageAlign = ContentAlignment.MiddleCenter };
            lblName = new Label { Location = new Point(104, 4), Size = new Size(320, 20), Font = new Font(Font, FontStyle.Bold) };
            lblDesc = new Label { Location = new Point(104, 26), Size = new Size(320, 48) };
            Controls.AddRange(new Control[] { chkSelected, lblImg, lblName, lblDesc });
            Click += toggle;
            foreach (Control c in Controls)
            {
                c.Click += toggle;
                c.MouseEnter += (s, e) => OnMouseEnter(e);
            }
        }

        public void setChecked(bool value)
        {
            _checked = value;
            chkSelected.Checked = value;
        }

        public bool isChecked()
        {
            return _checked;
        }

        private void toggle(object sender, EventArgs e)
        {
            setChecked(!_checked);
            checkChanged?.Invoke(this, EventArgs.Empty);
        }
    }
}
