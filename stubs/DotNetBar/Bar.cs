// Stands in for DevComponents.DotNetBar's Bar, BaseItem, ButtonItem and SubItemsCollection: the bar is a plain
// MenuStrip; each item owns a ToolStripMenuItem that shows its text and image and raises the item's Click.
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class SubItemsCollection : Collection<BaseItem>
    {
        readonly ToolStripItemCollection _target;
        internal SubItemsCollection(ToolStripItemCollection target) { _target = target; }

        public void AddRange(BaseItem[] items) { foreach (var i in items) Add(i); }

        protected override void InsertItem(int index, BaseItem item) { base.InsertItem(index, item); Sync(); }
        protected override void RemoveItem(int index) { base.RemoveItem(index); Sync(); }
        protected override void ClearItems() { base.ClearItems(); Sync(); }

        // Items that begin a group get a separator before them.
        internal void Sync()
        {
            _target.Clear();
            foreach (var i in this)
            {
                if (i.BeginGroup && _target.Count > 0) _target.Add(new ToolStripSeparator());
                _target.Add(i.ToolItem);
            }
        }
    }

    [ToolboxItem(false)]
    public class BaseItem : Component
    {
        internal readonly ToolStripMenuItem ToolItem = new ToolStripMenuItem();

        public BaseItem()
        {
            SubItems = new SubItemsCollection(ToolItem.DropDownItems);
            ToolItem.Click += (s, e) => OnClick(e);
            ToolItem.DropDownOpening += (s, e) => SubItems.Sync();
        }

        public string Name { get => ToolItem.Name; set => ToolItem.Name = value; }
        public virtual string Text { get => ToolItem.Text; set => ToolItem.Text = value; }
        public bool Visible { get => ToolItem.Available; set => ToolItem.Available = value; }
        public bool Enabled { get => ToolItem.Enabled; set => ToolItem.Enabled = value; }
        public string Tooltip { get => ToolItem.ToolTipText; set => ToolItem.ToolTipText = value; }
        public object Tag { get; set; }
        public bool BeginGroup { get; set; }
        public SubItemsCollection SubItems { get; }

        public event EventHandler Click;
        protected virtual void OnClick(EventArgs e) => Click?.Invoke(this, e);
        public void RaiseClick() => OnClick(EventArgs.Empty);
    }

    public class ButtonItem : BaseItem
    {
        public ButtonItem() { }
        public ButtonItem(string name) { Name = name; }
        public ButtonItem(string name, string text) { Name = name; Text = text; }

        public Image Image { get => ToolItem.Image; set => ToolItem.Image = value; }
        public bool Checked { get => ToolItem.Checked; set => ToolItem.Checked = value; }
        public bool AutoExpandOnClick { get; set; }
        public eButtonStyle ButtonStyle { get; set; }
        public eImagePosition ImagePosition { get; set; }
        public eButtonColor ColorTable { get; set; }
        public eItemAlignment ItemAlignment { get; set; }
        public int SubItemsExpandWidth { get; set; }
    }

    // Stands in for DevComponents.DotNetBar.ColorScheme: the bar's colours as plain values.
    public class ColorScheme
    {
        public Color BarBackground { get; set; }
        public Color BarBackground2 { get; set; }
        public Color BarCaptionBackground { get; set; }
        public Color BarCaptionBackground2 { get; set; }
    }

    public class Bar : Control, ISupportInitialize
    {
        readonly MenuStrip _menu = new MenuStrip { Dock = DockStyle.Fill };

        public Bar()
        {
            Items = new SubItemsCollection(_menu.Items);
            Controls.Add(_menu);
        }

        public SubItemsCollection Items { get; }
        public bool AntiAlias { get; set; }
        public bool Stretch { get; set; }
        public eDotNetBarStyle Style { get; set; }
        public eBarType BarType { get; set; }
        public bool MenuBar { get; set; }
        public bool RoundCorners { get; set; }
        public ColorScheme ColorScheme { get; } = new ColorScheme();

        public void BeginInit() { }
        public void EndInit() { Items.Sync(); }
    }
}
