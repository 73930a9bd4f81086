// Stands in for DevComponents.DotNetBar.Controls (CheckBoxX, TextBoxX, ComboBoxEx, GroupPanel, ProgressBarX,
// ReflectionImage, DataGridViewX, ListViewEx) on the plain WinForms controls they extend.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar.Controls
{
    public class CheckBoxX : CheckBox
    {
        eCheckBoxStyle _style;

        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public eDotNetBarStyle Style { get; set; }
        public object CheckValueChecked { get; set; } = "Y";
        public object CheckValueUnchecked { get; set; } = "N";
        public event EventHandler CheckValueChanged;

        // "Y" (CheckValueChecked) checks the box; any other value clears it.
        public object CheckValue
        {
            get => Checked ? CheckValueChecked : CheckValueUnchecked;
            set => Checked = Equals(value, CheckValueChecked) || Equals(value?.ToString(), CheckValueChecked?.ToString());
        }

        // A RadioButton-style box checks on click and unchecks the radio-style boxes beside it.
        public eCheckBoxStyle CheckBoxStyle
        {
            get => _style;
            set { _style = value; AutoCheck = value == eCheckBoxStyle.CheckBox; }
        }

        protected override void OnClick(EventArgs e)
        {
            if (_style == eCheckBoxStyle.RadioButton) Checked = true;
            base.OnClick(e);
        }

        protected override void OnCheckedChanged(EventArgs e)
        {
            if (_style == eCheckBoxStyle.RadioButton && Checked && Parent != null)
                foreach (Control c in Parent.Controls)
                    if (c != this && c is CheckBoxX x && x._style == eCheckBoxStyle.RadioButton) x.Checked = false;
            base.OnCheckedChanged(e);
            CheckValueChanged?.Invoke(this, e);
        }
    }

    public class TextBoxX : TextBox
    {
        readonly Label _watermark = new Label { ForeColor = SystemColors.GrayText, Dock = DockStyle.Fill, BackColor = Color.Transparent };

        public ElementStyle Border { get; } = new ElementStyle();
        public DevComponents.Editors.InputButtonSettings ButtonCustom { get; } = new DevComponents.Editors.InputButtonSettings();
        public event EventHandler ButtonCustomClick;
        public eWatermarkBehavior WatermarkBehavior { get; set; }
        public bool WatermarkEnabled { get => _watermarkEnabled; set { _watermarkEnabled = value; ShowWatermark(); } }
        bool _watermarkEnabled = true;
        public Color WatermarkColor { get => _watermark.ForeColor; set => _watermark.ForeColor = value; }
        public Font WatermarkFont { get => _watermark.Font; set => _watermark.Font = value; }
        public string WatermarkText { get => _watermark.Text; set { _watermark.Text = value; ShowWatermark(); } }

        public TextBoxX()
        {
            ButtonCustom.Button = new Button { Dock = DockStyle.Right, Width = 22, Visible = false, Text = "..." };
            ButtonCustom.Button.Click += (s, e) => ButtonCustomClick?.Invoke(this, e);
            _watermark.Click += (s, e) => Focus();
            Controls.Add(_watermark);
            Controls.Add(ButtonCustom.Button);
        }

        void ShowWatermark() =>
            _watermark.Visible = _watermarkEnabled && !string.IsNullOrEmpty(_watermark.Text) && TextLength == 0 &&
                                 (WatermarkBehavior == eWatermarkBehavior.HideNonEmpty || !Focused);

        protected override void OnTextChanged(EventArgs e) { ShowWatermark(); base.OnTextChanged(e); }
        protected override void OnGotFocus(EventArgs e) { ShowWatermark(); base.OnGotFocus(e); }
        protected override void OnLostFocus(EventArgs e) { ShowWatermark(); base.OnLostFocus(e); }
    }

    public class ComboBoxEx : ComboBox
    {
        public eDotNetBarStyle Style { get; set; }
        public string WatermarkText { get; set; }

        // an owner-drawn box draws its items' text itself, then lets the form's DrawItem handlers draw over it
        protected override void OnDrawItem(DrawItemEventArgs e)
        {
            e.DrawBackground();
            if (e.Index >= 0 && e.Index < Items.Count)
                TextRenderer.DrawText(e.Graphics, GetItemText(Items[e.Index]), Font, e.Bounds, e.ForeColor, TextFormatFlags.VerticalCenter | TextFormatFlags.NoPrefix);
            e.DrawFocusRectangle();
            base.OnDrawItem(e);
        }
    }

    public class GroupPanel : GroupBox
    {
        public ElementStyle Style { get; } = new ElementStyle();
        public ElementStyle StyleMouseDown { get; } = new ElementStyle();
        public ElementStyle StyleMouseOver { get; } = new ElementStyle();
        public eDotNetBarStyle ColorSchemeStyle { get; set; }
        public Color CanvasColor { get; set; }
        public Color DisabledBackColor { get; set; }
        public bool DrawTitleBox { get; set; }
    }

    public class ProgressBarX : ProgressBar
    {
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public bool TextVisible { get; set; }
        public new eDotNetBarStyle Style { get; set; }
    }

    public class ReflectionImage : PictureBox
    {
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public ReflectionImage() { SizeMode = PictureBoxSizeMode.CenterImage; }
    }

    public class DataGridViewX : DataGridView { }

    public class ListViewEx : ListView
    {
        public ElementStyle Border { get; } = new ElementStyle();
    }
}
