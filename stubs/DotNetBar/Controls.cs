// Stands in for DevComponents.DotNetBar's simple controls (ButtonX, LabelX, PanelEx, StyleManager) on plain
// WinForms controls: they draw and raise their events as the WinForms control they derive from.
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class ButtonX : Button
    {
        readonly ToolTip _tip = new ToolTip();
        string _tooltip;

        public eButtonColor ColorTable { get; set; }
        public eDotNetBarStyle Style { get; set; }
        public bool Checked { get; set; }
        public Size ImageFixedSize { get; set; }
        public string Tooltip { get => _tooltip; set { _tooltip = value; _tip.SetToolTip(this, value); } }

        // The image's side of the text, as the caption sits opposite it.
        public eImagePosition ImagePosition
        {
            get => TextImageRelation == TextImageRelation.TextBeforeImage ? eImagePosition.Right : TextImageRelation == TextImageRelation.ImageAboveText ? eImagePosition.Top
                 : TextImageRelation == TextImageRelation.TextAboveImage ? eImagePosition.Bottom : eImagePosition.Left;
            set => TextImageRelation = value == eImagePosition.Right ? TextImageRelation.TextBeforeImage : value == eImagePosition.Top ? TextImageRelation.ImageAboveText
                 : value == eImagePosition.Bottom ? TextImageRelation.TextAboveImage : TextImageRelation.ImageBeforeText;
        }

        public eButtonTextAlignment TextAlignment
        {
            get => TextAlign == ContentAlignment.MiddleLeft ? eButtonTextAlignment.Left : TextAlign == ContentAlignment.MiddleRight ? eButtonTextAlignment.Right : eButtonTextAlignment.Center;
            set => TextAlign = value == eButtonTextAlignment.Left ? ContentAlignment.MiddleLeft : value == eButtonTextAlignment.Right ? ContentAlignment.MiddleRight : ContentAlignment.MiddleCenter;
        }
    }

    public class LabelX : Label
    {
        StringAlignment _align = StringAlignment.Near, _lineAlign = StringAlignment.Center;

        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public bool WordWrap { get; set; }
        public string Symbol { get; set; }
        public int PaddingLeft { get => Padding.Left; set => Padding = new Padding(value, Padding.Top, Padding.Right, Padding.Bottom); }
        public int PaddingRight { get => Padding.Right; set => Padding = new Padding(Padding.Left, Padding.Top, value, Padding.Bottom); }
        public int PaddingTop { get => Padding.Top; set => Padding = new Padding(Padding.Left, value, Padding.Right, Padding.Bottom); }
        public int PaddingBottom { get => Padding.Bottom; set => Padding = new Padding(Padding.Left, Padding.Top, Padding.Right, value); }
        public StringAlignment TextAlignment { get => _align; set { _align = value; Align(); } }
        public StringAlignment TextLineAlignment { get => _lineAlign; set { _lineAlign = value; Align(); } }

        void Align()
        {
            int col = (int)_align, row = (int)_lineAlign;
            TextAlign = (ContentAlignment)(1 << (col + 4 * row));
        }

        public LabelX() { Align(); }
    }

    public class PanelEx : Panel
    {
        public ItemStyle Style { get; } = new ItemStyle();
        public eDotNetBarStyle ColorSchemeStyle { get; set; }
        public Color CanvasColor { get; set; }
        public Color DisabledBackColor { get; set; }

        [Browsable(true)]
        public override string Text { get => base.Text; set { base.Text = value; Invalidate(); } }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (string.IsNullOrEmpty(Text)) return;
            using (var f = new StringFormat { Alignment = Style.Alignment, LineAlignment = Style.LineAlignment })
            using (var b = new SolidBrush(Style.ForeColor.Color.IsEmpty ? ForeColor : Style.ForeColor.Color))
                e.Graphics.DrawString(Text, Font, b, ClientRectangle, f);
        }
    }

    public class StyleManager : Component
    {
        public StyleManager() { }
        public StyleManager(IContainer container) { container?.Add(this); }
        public eStyle ManagerStyle { get; set; }
        public Color ManagerColorTint { get; set; }
        public Metro.ColorTables.MetroColorGeneratorParameters MetroColorParameters { get; set; }
    }
}

namespace DevComponents.DotNetBar.Metro.ColorTables
{
    public struct MetroColorGeneratorParameters
    {
        public MetroColorGeneratorParameters(Color canvasColor, Color baseColor) { CanvasColor = canvasColor; BaseColor = baseColor; }
        public Color CanvasColor { get; set; }
        public Color BaseColor { get; set; }
    }
}
