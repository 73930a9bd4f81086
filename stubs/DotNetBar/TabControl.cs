// Stands in for DevComponents.DotNetBar's TabControl, TabControlPanel and TabItem: a strip of tab buttons
// over the panels; the selected tab's attached panel is shown and SelectedTabChanged is raised.
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class TabItem : Component
    {
        internal TabControl Owner;
        internal readonly RadioButton Header = new RadioButton { Appearance = Appearance.Button, AutoSize = true, AutoCheck = false };

        public TabItem() { Header.Click += (s, e) => { if (Owner != null) Owner.SelectedTab = this; Click?.Invoke(this, e); }; }
        public TabItem(IContainer container) : this() { container?.Add(this); }

        public string Name { get; set; }
        public string Text { get => Header.Text; set => Header.Text = value; }
        public Image Image { get => Header.Image; set => Header.Image = value; }
        public bool Visible { get => Header.Visible; set => Header.Visible = value; }
        public string Tooltip { get; set; }
        public object Tag { get; set; }
        public Control AttachedControl { get; set; }
        public event EventHandler Click;
    }

    public class TabsCollection : Collection<TabItem>
    {
        readonly TabControl _owner;
        internal TabsCollection(TabControl owner) { _owner = owner; }

        protected override void InsertItem(int index, TabItem item)
        {
            base.InsertItem(index, item);
            item.Owner = _owner;
            _owner.Strip.Controls.Add(item.Header);
            _owner.Strip.Controls.SetChildIndex(item.Header, index);
            if (_owner.SelectedTab == null) _owner.SelectedTab = item;
        }

        protected override void RemoveItem(int index)
        {
            var item = this[index];
            base.RemoveItem(index);
            _owner.Strip.Controls.Remove(item.Header);
            if (_owner.SelectedTab == item) _owner.SelectedTab = Count > 0 ? this[0] : null;
        }
    }

    public class TabControl : Control, ISupportInitialize
    {
        internal readonly FlowLayoutPanel Strip = new FlowLayoutPanel { Dock = DockStyle.Top, AutoSize = true, WrapContents = false };
        TabItem _selected;

        public TabControl()
        {
            Tabs = new TabsCollection(this);
            Controls.Add(Strip);
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
        }

        public TabsCollection Tabs { get; }
        public bool CanReorderTabs { get; set; }
        public eTabStripStyle Style { get; set; }
        public eTabLayoutType TabLayoutType { get; set; }
        public bool TabsVisible { get => Strip.Visible; set => Strip.Visible = value; }
        public ItemStyle ColorScheme { get; } = new ItemStyle();
        public Font SelectedTabFont { get; set; }
        public event EventHandler SelectedTabChanged;
        public void BeginInit() { }
        public void EndInit() { }

        public TabItem SelectedTab
        {
            get => _selected;
            set
            {
                if (_selected == value) return;
                _selected = value;
                ShowSelected();
                SelectedTabChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        // Only the selected tab's panel is shown; the designer attaches the panels after adding the tabs, so this
        // runs again when the control is created.
        void ShowSelected()
        {
            foreach (var t in Tabs)
            {
                t.Header.Checked = t == _selected;
                if (t.AttachedControl != null) t.AttachedControl.Visible = t == _selected;
            }
            _selected?.AttachedControl?.BringToFront();
        }

        protected override void OnCreateControl() { base.OnCreateControl(); ShowSelected(); }

        public int SelectedTabIndex
        {
            get => _selected == null ? -1 : Tabs.IndexOf(_selected);
            set => SelectedTab = value >= 0 && value < Tabs.Count ? Tabs[value] : null;
        }

        protected override void OnControlAdded(ControlEventArgs e)
        {
            base.OnControlAdded(e);
            if (e.Control is TabControlPanel p)
            {
                p.Dock = DockStyle.Fill;
                p.Visible = p.TabItem == null || p.TabItem == _selected;
            }
        }
    }

    public class TabControlPanel : Panel
    {
        public TabItem TabItem { get; set; }
        public ItemStyle Style { get; } = new ItemStyle();
        public ItemStyle StyleMouseDown { get; } = new ItemStyle();
        public ItemStyle StyleMouseOver { get; } = new ItemStyle();
        public eDotNetBarStyle ColorSchemeStyle { get; set; }
    }

    public class ExpandableSplitter : Splitter
    {
        bool _expanded = true;

        public Control ExpandableControl { get; set; }
        public bool Expandable { get; set; } = true;
        public eSplitterStyle Style { get; set; }
        public Color BackColor2 { get; set; }
        public eColorSchemePart BackColorSchemePart { get; set; }
        public eColorSchemePart BackColor2SchemePart { get; set; }
        public Color ExpandFillColor { get; set; }
        public eColorSchemePart ExpandFillColorSchemePart { get; set; }
        public Color ExpandLineColor { get; set; }
        public eColorSchemePart ExpandLineColorSchemePart { get; set; }
        public Color GripDarkColor { get; set; }
        public eColorSchemePart GripDarkColorSchemePart { get; set; }
        public Color GripLightColor { get; set; }
        public eColorSchemePart GripLightColorSchemePart { get; set; }
        public Color HotBackColor { get; set; }
        public Color HotBackColor2 { get; set; }
        public eColorSchemePart HotBackColorSchemePart { get; set; }
        public eColorSchemePart HotBackColor2SchemePart { get; set; }
        public Color HotExpandFillColor { get; set; }
        public eColorSchemePart HotExpandFillColorSchemePart { get; set; }
        public Color HotExpandLineColor { get; set; }
        public eColorSchemePart HotExpandLineColorSchemePart { get; set; }
        public Color HotGripDarkColor { get; set; }
        public eColorSchemePart HotGripDarkColorSchemePart { get; set; }
        public Color HotGripLightColor { get; set; }
        public eColorSchemePart HotGripLightColorSchemePart { get; set; }
        public event EventHandler ExpandedChanged;

        // Collapsing hides the expandable control; expanding shows it again.
        public bool Expanded
        {
            get => _expanded;
            set
            {
                if (_expanded == value) return;
                _expanded = value;
                if (ExpandableControl != null) ExpandableControl.Visible = value;
                ExpandedChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        protected override void OnDoubleClick(EventArgs e) { if (Expandable) Expanded = !Expanded; base.OnDoubleClick(e); }
    }
}
