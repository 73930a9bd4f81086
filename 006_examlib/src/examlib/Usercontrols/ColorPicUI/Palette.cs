using System;
using System.Drawing;
using System.Windows.Forms;
using examdata.client.examProperties.answers;
using examlib.UserControls.PaintControls;

namespace examlib.UserControls.ColorPicUI
{
    /// <summary>
    /// The colour picture's palette: a block per colour of the config (left click picks the pen colour,
    /// right click the erase colour), the pen widths, the enabled draw modes and a reset of the picture.
    /// </summary>
    public class Palette : UserControl
    {
        private static readonly int[] PenWidths = { 2, 5, 10 };

        public PaletteConfig config;

        public event PenWidthChangeEventHandler PenWidthChange;
        public event ColorChangeEventHandler ForeColorChange;
        public event ColorChangeEventHandler EraseColorChange;
        public event DrawModeChangeEventHandler DrawModeChange;
        public event ResetChangeEventHandler ResetPicChange;

        public Palette(PaletteConfig cfg)
        {
            config = cfg;
            DoubleBuffered = true;
            Size = new Size(70, 200);
            Display();
        }

        public void Display()
        {
            SuspendLayout();
            Controls.Clear();
            if (config == null) { ResumeLayout(); return; }
            Size block = config.BlockSize.IsEmpty ? new Size(24, 24) : config.BlockSize;
            int x = 2, y = 2, col = 0;
            foreach (Color c in config.PaletteColors)
            {
                var cb = new ColorBlock(c, "Color" + c.ToArgb()) { Location = new Point(x, y), Size = block, Cursor = Cursors.Hand };
                cb.MouseUp += Block_MouseUp;
                Controls.Add(cb);
                if (++col == 2) { col = 0; x = 2; y += block.Height + 2; } else x += block.Width + 2;
            }
            if (col != 0) y += block.Height + 2;
            y += 4;
            foreach (int w in PenWidths)
            {
                int width = w;
                var b = new Button { Text = width.ToString(), Location = new Point(2, y), Size = new Size(2 * block.Width + 2, 22), Name = "width" + width };
                b.Click += (s, e) => { if (PenWidthChange != null) PenWidthChange(this, new PenWidthChangeEventArgs(width)); };
                Controls.Add(b);
                y += 24;
            }
            if (config.EnabledDrawModes != null && config.EnabledDrawModes.Count > 1)
            {
                foreach (PaletteConfig.DrawType dt in config.EnabledDrawModes)
                {
                    var mode = dt;
                    var b = new Button { Text = mode.ToString(), Location = new Point(2, y), Size = new Size(2 * block.Width + 2, 22), Name = "mode" + mode };
                    b.Click += (s, e) => { if (DrawModeChange != null) DrawModeChange(this, new DrawModeChangeEventArgs(mode)); };
                    Controls.Add(b);
                    y += 24;
                }
            }
            var reset = new Button { Text = ClientExam.ClientShell.getLanguagePhrase("Reset"), Location = new Point(2, y), Size = new Size(2 * block.Width + 2, 22), Name = "reset" };
            reset.Click += (s, e) => { if (ResetPicChange != null) ResetPicChange(this, EventArgs.Empty); };
            Controls.Add(reset);
            Size = new Size(2 * block.Width + 6, y + 26);
            ResumeLayout();
        }

        private void Block_MouseUp(object sender, MouseEventArgs e)
        {
            var cb = (ColorBlock)sender;
            if (e.Button == MouseButtons.Right)
            {
                if (EraseColorChange != null) EraseColorChange(this, new ColorChangeEventArgs(cb.color));
            }
            else if (ForeColorChange != null)
                ForeColorChange(this, new ColorChangeEventArgs(cb.color));
        }
    }
}
