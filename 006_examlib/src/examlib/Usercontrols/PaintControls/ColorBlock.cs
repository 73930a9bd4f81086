using System.Drawing;
using System.Windows.Forms;

namespace examlib.UserControls.PaintControls
{
    /// <summary>A square of one colour; the palette and the hot spot panels pick colours with it.</summary>
    public class ColorBlock : Control
    {
        private Color _color = Color.Black;

        public ColorBlock()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.UserPaint | ControlStyles.ResizeRedraw, true);
            Size = new Size(24, 24);
        }

        public ColorBlock(Color c, string name) : this()
        {
            _color = c;
            Name = name;
        }

        public Color color
        {
            get { return _color; }
            set { _color = value; Invalidate(); }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            using (var br = new SolidBrush(_color))
                e.Graphics.FillRectangle(br, ClientRectangle);
            e.Graphics.DrawRectangle(Pens.Black, 0, 0, Width - 1, Height - 1);
        }
    }
}
