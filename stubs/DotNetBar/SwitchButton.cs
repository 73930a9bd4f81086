// Stands in for DevComponents.DotNetBar's BaseItemControl (the base of its item-hosting controls) and
// DevComponents.DotNetBar.Controls.SwitchButton: an on/off switch that flips its Value on click, draws the
// OnText/OffText of its state and raises ValueChanged (so a data binding follows it).
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class BaseItemControl : Control { }
}

namespace DevComponents.DotNetBar.Controls
{
    public class SwitchButton : BaseItemControl
    {
        bool _value;

        public string OnText { get; set; } = "ON";
        public string OffText { get; set; } = "OFF";
        public event EventHandler ValueChanged;

        public bool Value
        {
            get => _value;
            set { if (_value == value) return; _value = value; Invalidate(); ValueChanged?.Invoke(this, EventArgs.Empty); }
        }

        protected override void OnClick(EventArgs e)
        {
            Value = !Value;
            base.OnClick(e);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            TextRenderer.DrawText(e.Graphics, _value ? OnText : OffText, Font, ClientRectangle, ForeColor);
        }
    }
}
