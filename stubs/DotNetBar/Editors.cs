// Stands in for DevComponents.Editors (ComboItem) and DevComponents.Editors.DateTimeAdv (DateTimeInput) on
// plain WinForms: a ComboItem shows its Text in a combo box; DateTimeInput is a DateTimePicker.
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.Editors
{
    // Stands in for DevComponents.Editors.InputButtonSettings: the settings of a button inside an input control.
    public class InputButtonSettings
    {
        internal Button Button = new Button { Visible = false };
        public bool Visible { get => Button.Visible; set => Button.Visible = value; }
        public string Text { get => Button.Text; set => Button.Text = value; }
        public Image Image { get => Button.Image; set => Button.Image = value; }
        public bool Enabled { get => Button.Enabled; set => Button.Enabled = value; }
        public DevComponents.DotNetBar.eShortcut Shortcut { get; set; }
    }

    public class ComboItem
    {
        public ComboItem() { }
        public ComboItem(string text) { Text = text; }
        public string Text { get; set; }
        public string Name { get; set; }
        public object Value { get; set; }
        public object Tag { get; set; }
        public Image Image { get; set; }
        public override string ToString() => Text;
    }
}

namespace DevComponents.Editors.DateTimeAdv
{
    public class DateTimeInput : DateTimePicker, System.ComponentModel.ISupportInitialize
    {
        public DevComponents.DotNetBar.ElementStyle BackgroundStyle { get; } = new DevComponents.DotNetBar.ElementStyle();
        public DevComponents.DotNetBar.eDotNetBarStyle Style { get; set; }
        public InputButtonSettings ButtonDropDown { get; } = new InputButtonSettings { Visible = true };
        public bool IsPopupCalendarOpen { get; set; }
        public SingleMonthCalendar MonthCalendar { get; } = new SingleMonthCalendar();
        public void BeginInit() { }
        public void EndInit() { }
    }

    // Stands in for the drop-down calendar's settings; the stand-in picker keeps them as values.
    public class SingleMonthCalendar
    {
        public System.DateTime[] AnnuallyMarkedDates { get; set; }
        public System.DateTime[] MarkedDates { get; set; }
        public System.DateTime[] MonthlyMarkedDates { get; set; }
        public System.DayOfWeek[] WeeklyMarkedDays { get; set; }
        public DevComponents.DotNetBar.ElementStyle BackgroundStyle { get; } = new DevComponents.DotNetBar.ElementStyle();
        public DevComponents.DotNetBar.ElementStyle CommandsBackgroundStyle { get; } = new DevComponents.DotNetBar.ElementStyle();
        public DevComponents.DotNetBar.ElementStyle NavigationBackgroundStyle { get; } = new DevComponents.DotNetBar.ElementStyle();
        public Size CalendarDimensions { get; set; }
        public bool ClearButtonVisible { get; set; }
        public bool TodayButtonVisible { get; set; }
        public System.DateTime DisplayMonth { get; set; }
        public System.DayOfWeek FirstDayOfWeek { get; set; }
    }
}

namespace DevComponents.DotNetBar.ColorPickers
{
    // Stands in for DevComponents.DotNetBar.ColorPickers.ColorCombControl: a grid of colour swatches; clicking one
    // sets SelectedColor and raises SelectedColorChanged.
    public class ColorCombControl : FlowLayoutPanel
    {
        Color _selected = Color.Empty;

        public ColorCombControl()
        {
            foreach (var c in new[] { Color.Black, Color.White, Color.Red, Color.Orange, Color.Yellow, Color.Lime, Color.Green, Color.Cyan,
                                      Color.Blue, Color.Navy, Color.Purple, Color.Magenta, Color.Brown, Color.Gray, Color.Silver, Color.Pink })
            {
                var swatch = new Panel { BackColor = c, Size = new Size(18, 18), Margin = new Padding(1), BorderStyle = BorderStyle.FixedSingle };
                swatch.Click += (s, e) => SelectedColor = ((Control)s).BackColor;
                Controls.Add(swatch);
            }
        }

        public Color SelectedColor
        {
            get => _selected;
            set { if (_selected == value) return; _selected = value; SelectedColorChanged?.Invoke(this, System.EventArgs.Empty); }
        }

        public event System.EventHandler SelectedColorChanged;
    }
}

namespace DevComponents.DotNetBar.Rendering { internal static class NamespaceMarker { } }
