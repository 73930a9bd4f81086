// Stands in for DevComponents.AdvTree (AdvTree, Node, Cell, ColumnHeader, NodeConnector and their event args):
// a plain owner-drawn control that shows the nodes as indented rows with one cell per column under a header row,
// places each cell's HostedControl in its cell, expands/collapses nodes, selects on click and raises NodeClick,
// NodeDoubleClick, NodeMouseUp, AfterExpand and ColumnHeaderMouseDown.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DevComponents.DotNetBar;

namespace DevComponents.AdvTree
{
    public enum eNodeExpandVisibility { Auto, Visible, Hidden }
    public enum eMultiSelectRule { SameParent, AllNodes }
    public enum eCellPartAlignment { NearCenter, FarCenter, NearTop, CenterTop, FarTop, NearBottom, CenterBottom, FarBottom, Default }
    public enum eTreeAction { Code, Mouse, Keyboard, Expand, Collapse }
    public enum eColumnSizeType { Absolute, Relative }

    public delegate void TreeNodeMouseEventHandler(object sender, TreeNodeMouseEventArgs e);
    public delegate void AdvTreeNodeEventHandler(object sender, AdvTreeNodeEventArgs e);

    public class TreeNodeMouseEventArgs : MouseEventArgs
    {
        public TreeNodeMouseEventArgs(Node node, MouseButtons button, int clicks, int delta, int x, int y) : base(button, clicks, x, y, delta) { Node = node; }
        public Node Node { get; }
    }

    public class AdvTreeNodeEventArgs : EventArgs
    {
        public AdvTreeNodeEventArgs(eTreeAction action, Node node) { Action = action; Node = node; }
        public eTreeAction Action { get; }
        public Node Node { get; }
    }

    public class NodeConnector : Component
    {
        public Color LineColor { get; set; } = SystemColors.ControlText;
        public System.Drawing.Drawing2D.DashStyle DashStyle { get; set; }
    }

    public class Cell
    {
        Control _hosted;
        string _text = "";

        public Cell() { }
        public Cell(string text) { _text = text ?? ""; }
        public Cell(string text, ElementStyle style) : this(text) { StyleNormal = style; }

        public string Text { get => _text; set { _text = value ?? ""; Parent?.TreeControl?.Invalidate(); } }
        public string Name { get; set; }
        public object Tag { get; set; }
        public Image Image { get => Images.Image; set => Images.Image = value; }
        public ElementStyle StyleNormal { get; set; }
        public eCellPartAlignment ImageAlignment { get; set; }
        public CellImages Images { get; } = new CellImages();
        public Node Parent { get; internal set; }

        // A hosted control sits inside the cell; the tree adds it to its own controls and moves it with the row.
        public Control HostedControl
        {
            get => _hosted;
            set { var tree = Parent?.TreeControl; if (_hosted != null) tree?.Controls.Remove(_hosted); _hosted = value; tree?.Relayout(); }
        }
    }

    // Stands in for DevComponents.AdvTree.CellImages: the image a cell shows.
    public class CellImages
    {
        public Image Image { get; set; }
    }

    public class CellCollection : Collection<Cell>
    {
        readonly Node _owner;
        internal CellCollection(Node owner) { _owner = owner; }
        public void AddRange(Cell[] cells) { foreach (var c in cells) Add(c); }
        protected override void InsertItem(int index, Cell item) { item.Parent = _owner; base.InsertItem(index, item); _owner.TreeControl?.Relayout(); }
        protected override void RemoveItem(int index) { var c = this[index]; if (c.HostedControl != null) _owner.TreeControl?.Controls.Remove(c.HostedControl); base.RemoveItem(index); _owner.TreeControl?.Relayout(); }
    }

    public class NodeCollection : Collection<Node>
    {
        readonly Node _parentNode;
        readonly AdvTree _tree;
        internal NodeCollection(Node parentNode, AdvTree tree) { _parentNode = parentNode; _tree = tree; }

        internal AdvTree Tree => _tree ?? _parentNode?.TreeControl;
        public void AddRange(Node[] nodes) { foreach (var n in nodes) Add(n); }
        internal void Reorder(List<Node> order) { for (int i = 0; i < order.Count; i++) Items[i] = order[i]; }

        protected override void InsertItem(int index, Node item)
        {
            item.Parent = _parentNode;
            item.OwnerTree = _tree;
            base.InsertItem(index, item);
            Tree?.Relayout();
        }

        protected override void RemoveItem(int index)
        {
            var n = this[index];
            base.RemoveItem(index);
            Tree?.Detach(n);
            n.Parent = null;
            n.OwnerTree = null;
            Tree?.Relayout();
        }

        protected override void ClearItems()
        {
            var old = new List<Node>(this);
            base.ClearItems();
            foreach (var n in old) { Tree?.Detach(n); n.Parent = null; n.OwnerTree = null; }
            Tree?.Relayout();
        }
    }

    public class Node
    {
        bool _expanded;

        public Node()
        {
            Cells = new CellCollection(this) { new Cell() };
            Nodes = new NodeCollection(this, null);
        }

        public Node(string text) : this() { Text = text; }

        public string Text { get => Cells[0].Text; set => Cells[0].Text = value; }
        public string Name { get; set; }
        public object Tag { get; set; }
        public object DataKey { get; set; }
        public Image Image { get; set; }
        public ElementStyle Style { get; set; }
        public bool Visible { get; set; } = true;
        public bool Selectable { get; set; } = true;
        public eNodeExpandVisibility ExpandVisibility { get; set; }
        public eCellPartAlignment ImageAlignment { get; set; }
        public Control HostedControl { get => Cells[0].HostedControl; set => Cells[0].HostedControl = value; }
        public CellCollection Cells { get; }
        public NodeCollection Nodes { get; }
        public Node Parent { get; internal set; }
        internal AdvTree OwnerTree;

        public AdvTree TreeControl => OwnerTree ?? Parent?.TreeControl;
        public int Level => Parent == null ? 0 : Parent.Level + 1;
        public int Index => Parent != null ? Parent.Nodes.IndexOf(this) : OwnerTree?.Nodes.IndexOf(this) ?? -1;
        public bool HasChildNodes => Nodes.Count > 0;
        public bool IsSelected => TreeControl != null && TreeControl.SelectedNodes.Contains(this);

        public string FullPath
        {
            get
            {
                string sep = TreeControl?.PathSeparator ?? "\\";
                return Parent == null ? Text : Parent.FullPath + sep + Text;
            }
        }

        public bool Expanded
        {
            get => _expanded;
            set { if (value) Expand(); else Collapse(); }
        }

        public void Expand()
        {
            if (_expanded) return;
            _expanded = true;
            TreeControl?.NodeExpanded(this);
        }

        public void Collapse()
        {
            if (!_expanded) return;
            _expanded = false;
            TreeControl?.Relayout();
        }

        public void Toggle() => Expanded = !_expanded;
        public void EnsureVisible() { for (var p = Parent; p != null; p = p.Parent) p.Expand(); }

        public void Remove()
        {
            if (Parent != null) Parent.Nodes.Remove(this);
            else OwnerTree?.Nodes.Remove(this);
        }

        public override string ToString() => Text;
    }

    public class ColumnWidth
    {
        internal ColumnHeader Owner;
        int _absolute = 100;
        public int Absolute { get => _absolute; set { _absolute = value; Owner?.Tree?.Relayout(); } }
        public int Relative { get; set; }
        public bool AutoSize { get; set; }
    }

    public class ColumnHeader
    {
        bool _visible = true;
        bool _descending = true;

        public ColumnHeader() { Width = new ColumnWidth { Owner = this }; }
        public ColumnHeader(string text) : this() { Text = text; }

        public string Text { get; set; } = "";
        public string Name { get; set; }
        public object Tag { get; set; }
        public ColumnWidth Width { get; }
        public bool SortingEnabled { get; set; } = true;
        public bool Editable { get; set; }
        public int MinimumWidth { get; set; }
        public ElementStyle StyleNormal { get; set; }
        public bool Visible { get => _visible; set { _visible = value; Tree?.Relayout(); } }
        public bool IsMouseDown { get; internal set; }
        internal AdvTree Tree;

        public int Index => Tree?.Columns.IndexOf(this) ?? -1;

        // Widens the column to its header text and the longest text in it.
        public void AutoSize()
        {
            if (Tree == null) return;
            int i = Index, w = TextRenderer.MeasureText(Text, Tree.Font).Width;
            foreach (var n in Tree.Nodes)
                if (n.Cells.Count > i) w = Math.Max(w, TextRenderer.MeasureText(n.Cells[i].Text, Tree.Font).Width + (i == 0 ? Tree.ExpandWidth : 0));
            Width.Absolute = w + 8;
        }

        // Sort() alternates between ascending and descending order; Sort(reverse) sorts descending when reverse is true.
        public void Sort() => Sort(!_descending);

        public void Sort(bool reverse)
        {
            _descending = reverse;
            Tree?.SortNodes(Index, reverse);
        }
    }

    public class ColumnHeaderCollection : Collection<ColumnHeader>
    {
        readonly AdvTree _tree;
        internal ColumnHeaderCollection(AdvTree tree) { _tree = tree; }
        public void AddRange(ColumnHeader[] columns) { foreach (var c in columns) Add(c); }
        protected override void InsertItem(int index, ColumnHeader item) { item.Tree = _tree; base.InsertItem(index, item); _tree.Relayout(); }
        protected override void RemoveItem(int index) { this[index].Tree = null; base.RemoveItem(index); _tree.Relayout(); }

        public int GetColumnsWidth()
        {
            int w = 0;
            foreach (var c in this) if (c.Visible) w += c.Width.Absolute;
            return w;
        }
    }

    public class SelectedNodesCollection : Collection<Node> { }

    [ToolboxItem(true)]
    public class AdvTree : Control, ISupportInitialize
    {
        readonly VScrollBar _scroll = new VScrollBar { Dock = DockStyle.Right, Visible = false };
        readonly List<Node> _rows = new List<Node>();
        readonly List<int> _rowTops = new List<int>();
        int _updating;
        int _contentHeight;

        public AdvTree()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint | ControlStyles.Selectable, true);
            Nodes = new NodeCollection(null, this);
            Columns = new ColumnHeaderCollection(this);
            BackColor = SystemColors.Window;
            _scroll.Scroll += (s, e) => Relayout();
            Controls.Add(_scroll);
        }

        public NodeCollection Nodes { get; }
        public ColumnHeaderCollection Columns { get; }
        public SelectedNodesCollection SelectedNodes { get; } = new SelectedNodesCollection();
        public ElementStyleCollection Styles { get; } = new ElementStyleCollection();
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public ElementStyle NodeStyle { get; set; }
        public ElementStyle ColumnStyleNormal { get; set; }
        public NodeConnector NodesConnector { get; set; }
        public string LicenseKey { get; set; }
        public string PathSeparator { get; set; } = "\\";
        public bool MultiSelect { get; set; }
        public eMultiSelectRule MultiSelectRule { get; set; }
        public Size ExpandButtonSize { get; set; } = new Size(9, 9);
        public int ExpandWidth { get; set; } = 14;
        public int Indent { get; set; } = 16;
        public bool GridRowLines { get; set; }
        public bool GridColumnLines { get; set; }
        public bool DragDropEnabled { get; set; }
        public bool HotTracking { get; set; }
        public bool ColumnsVisible { get; set; } = true;
        public bool ExpandButtonVisible { get; set; } = true;
        public bool DragDropNodeCopyEnabled { get; set; }
        public bool DoubleClickTogglesNode { get; set; } = true;
        public Color ExpandBorderColor { get; set; }

        public event TreeNodeMouseEventHandler NodeClick;
        public event TreeNodeMouseEventHandler NodeDoubleClick;
        public event TreeNodeMouseEventHandler NodeMouseUp;
        public event TreeNodeMouseEventHandler NodeMouseDown;
        public event AdvTreeNodeEventHandler AfterExpand;
        public event AdvTreeNodeEventHandler AfterNodeSelect;
        public event MouseEventHandler ColumnHeaderMouseDown;

        public void BeginInit() { }
        public void EndInit() { Relayout(); }
        public void RecalcLayout() => Relayout();

        // Loads columns and nodes from XML: ColumnHeader elements (Text, Width) and Node elements (Text, Name) whose
        // Cell elements (Text) follow the node's own cell and whose Node elements are its children; Cells, Nodes and
        // Columns elements may group them. Names are matched without regard to case.
        public void Load(System.Xml.XmlDocument document)
        {
            BeginUpdate();
            try
            {
                Nodes.Clear();
                Columns.Clear();
                if (document.DocumentElement != null) LoadChildren(document.DocumentElement, Nodes);
            }
            finally { EndUpdate(); }
        }

        static string Attr(System.Xml.XmlElement e, string name)
        {
            foreach (System.Xml.XmlAttribute a in e.Attributes) if (string.Equals(a.Name, name, StringComparison.OrdinalIgnoreCase)) return a.Value;
            return null;
        }

        void LoadChildren(System.Xml.XmlElement parent, NodeCollection into)
        {
            if (IsNamed(parent, "Node")) { into.Add(LoadNode(parent)); return; }
            foreach (System.Xml.XmlNode x in parent.ChildNodes)
            {
                if (!(x is System.Xml.XmlElement e)) continue;
                if (IsNamed(e, "ColumnHeader"))
                {
                    var col = new ColumnHeader(Attr(e, "Text") ?? e.InnerText) { Name = Attr(e, "Name") };
                    if (int.TryParse(Attr(e, "Width"), out int w)) col.Width.Absolute = w;
                    Columns.Add(col);
                }
                else if (IsNamed(e, "Node")) into.Add(LoadNode(e));
                else LoadChildren(e, into);
            }
        }

        Node LoadNode(System.Xml.XmlElement e)
        {
            var n = new Node(Attr(e, "Text") ?? "") { Name = Attr(e, "Name") };
            foreach (System.Xml.XmlNode x in e.ChildNodes)
            {
                if (!(x is System.Xml.XmlElement c)) continue;
                if (IsNamed(c, "Cell")) n.Cells.Add(new Cell(Attr(c, "Text") ?? c.InnerText));
                else if (IsNamed(c, "Cells")) { foreach (System.Xml.XmlNode y in c.ChildNodes) if (y is System.Xml.XmlElement ce && IsNamed(ce, "Cell")) n.Cells.Add(new Cell(Attr(ce, "Text") ?? ce.InnerText)); }
                else if (IsNamed(c, "Node") || IsNamed(c, "Nodes")) LoadChildren(c, n.Nodes);
            }
            return n;
        }

        static bool IsNamed(System.Xml.XmlElement e, string name) => string.Equals(e.LocalName, name, StringComparison.OrdinalIgnoreCase);
        public void BeginUpdate() { _updating++; }
        public void EndUpdate() { if (_updating > 0) _updating--; Relayout(); }
        public void EndUpdate(bool performLayout) => EndUpdate();

        public Node SelectedNode
        {
            get => SelectedNodes.Count > 0 ? SelectedNodes[0] : null;
            set
            {
                SelectedNodes.Clear();
                if (value != null) { value.EnsureVisible(); SelectedNodes.Add(value); }
                Invalidate();
                AfterNodeSelect?.Invoke(this, new AdvTreeNodeEventArgs(eTreeAction.Code, value));
            }
        }

        public int SelectedIndex
        {
            get => SelectedNode == null ? -1 : SelectedNode.Index;
            set => SelectedNode = value >= 0 && value < Nodes.Count ? Nodes[value] : null;
        }

        int HeaderHeight => ColumnsVisible && Columns.Count > 0 ? Font.Height + 8 : 0;

        internal void NodeExpanded(Node n)
        {
            Relayout();
            AfterExpand?.Invoke(this, new AdvTreeNodeEventArgs(eTreeAction.Expand, n));
        }

        internal void Detach(Node n)
        {
            SelectedNodes.Remove(n);
            foreach (var c in n.Cells) if (c.HostedControl != null) Controls.Remove(c.HostedControl);
            foreach (var child in n.Nodes) Detach(child);
        }

        internal void SortNodes(int column, bool descending)
        {
            if (column < 0) return;
            var list = new List<Node>(Nodes);
            Comparison<Node> cmp = (a, b) => string.Compare(a.Cells.Count > column ? a.Cells[column].Text : "", b.Cells.Count > column ? b.Cells[column].Text : "", StringComparison.CurrentCulture);
            list.Sort((a, b) => descending ? cmp(b, a) : cmp(a, b));
            BeginUpdate();
            Nodes.Reorder(list);
            EndUpdate();
        }

        void Flatten(IEnumerable<Node> nodes)
        {
            foreach (var n in nodes)
            {
                if (!n.Visible) continue;
                _rows.Add(n);
                if (n.Expanded) Flatten(n.Nodes);
            }
        }

        int RowHeight(Node n)
        {
            int h = Font.Height + 6;
            foreach (var c in n.Cells) if (c.HostedControl != null) h = Math.Max(h, c.HostedControl.Height + 2);
            if (n.Image != null) h = Math.Max(h, n.Image.Height + 2);
            return h;
        }

        // Left edge and width of cell i of a row; without columns the cells follow each other 100 pixels wide.
        Rectangle CellBounds(Node n, int i, int top, int height)
        {
            int indent = n.Level * Indent + ExpandWidth;
            if (Columns.Count == 0)
                return i == 0 ? new Rectangle(indent, top, 100 + 100 * Math.Max(0, 1 - n.Cells.Count), height) : new Rectangle(indent + 100 * i, top, 100, height);
            int x = 0;
            for (int c = 0; c < Columns.Count; c++)
            {
                if (!Columns[c].Visible) { if (c == i) return Rectangle.Empty; continue; }
                int w = Columns[c].Width.Absolute;
                if (c == i) return c == 0 ? new Rectangle(x + indent, top, Math.Max(0, w - indent), height) : new Rectangle(x, top, w, height);
                x += w;
            }
            return Rectangle.Empty;
        }

        internal void Relayout()
        {
            if (_updating > 0) return;
            _rows.Clear();
            _rowTops.Clear();
            Flatten(Nodes);
            var shown = new HashSet<Control>();
            int y = 0;
            foreach (var n in _rows) { _rowTops.Add(y); y += RowHeight(n); }
            _contentHeight = y;
            int view = Math.Max(0, ClientSize.Height - HeaderHeight);
            _scroll.Visible = y > view;
            _scroll.Maximum = Math.Max(0, y);
            _scroll.LargeChange = Math.Max(1, view);
            _scroll.SmallChange = Font.Height + 6;
            _scroll.Value = _scroll.Visible ? Math.Min(_scroll.Value, Math.Max(0, y - view)) : 0;
            int offset = HeaderHeight - _scroll.Value;
            for (int r = 0; r < _rows.Count; r++)
            {
                var n = _rows[r];
                int h = RowHeight(n);
                for (int i = 0; i < n.Cells.Count; i++)
                {
                    var hc = n.Cells[i].HostedControl;
                    if (hc == null) continue;
                    var b = CellBounds(n, i, _rowTops[r] + offset, h);
                    if (!Controls.Contains(hc)) Controls.Add(hc);
                    hc.Bounds = new Rectangle(b.X + 1, b.Y + 1, Math.Max(1, b.Width - 2), Math.Min(hc.Height, h - 2));
                    hc.Visible = !b.IsEmpty && b.Bottom > HeaderHeight;
                    shown.Add(hc);
                }
            }
            foreach (Control c in Controls) if (c != _scroll && !shown.Contains(c)) c.Visible = false;
            Invalidate();
        }

        Node RowAt(int y)
        {
            int contentY = y - HeaderHeight + _scroll.Value;
            if (y < HeaderHeight) return null;
            for (int r = 0; r < _rows.Count; r++)
                if (contentY >= _rowTops[r] && contentY < _rowTops[r] + RowHeight(_rows[r])) return _rows[r];
            return null;
        }

        bool OnExpandButton(Node n, int x)
        {
            int left = n.Level * Indent;
            return (n.HasChildNodes || n.ExpandVisibility == eNodeExpandVisibility.Visible) && n.ExpandVisibility != eNodeExpandVisibility.Hidden && x >= left && x < left + ExpandWidth;
        }

        protected override void OnResize(EventArgs e) { base.OnResize(e); Relayout(); }
        protected override void OnFontChanged(EventArgs e) { base.OnFontChanged(e); Relayout(); }

        protected override void OnMouseWheel(MouseEventArgs e)
        {
            base.OnMouseWheel(e);
            if (!_scroll.Visible) return;
            _scroll.Value = Math.Max(0, Math.Min(_scroll.Maximum - _scroll.LargeChange + 1, _scroll.Value - e.Delta / 120 * _scroll.SmallChange));
            Relayout();
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            Focus();
            if (e.Y < HeaderHeight)
            {
                int x = 0;
                foreach (var col in Columns)
                {
                    if (!col.Visible) continue;
                    if (e.X >= x && e.X < x + col.Width.Absolute)
                    {
                        col.IsMouseDown = true;
                        try { ColumnHeaderMouseDown?.Invoke(col, e); } finally { col.IsMouseDown = false; }
                        break;
                    }
                    x += col.Width.Absolute;
                }
                return;
            }
            var n = RowAt(e.Y);
            if (n == null) return;
            if (OnExpandButton(n, e.X)) { n.Toggle(); return; }
            if (n.Selectable)
            {
                if (MultiSelect && (ModifierKeys & Keys.Control) != 0)
                {
                    if (!SelectedNodes.Remove(n)) SelectedNodes.Add(n);
                    Invalidate();
                }
                else if (!(SelectedNodes.Count == 1 && SelectedNodes[0] == n)) SelectedNode = n;
            }
            NodeMouseDown?.Invoke(this, new TreeNodeMouseEventArgs(n, e.Button, e.Clicks, e.Delta, e.X, e.Y));
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            var n = RowAt(e.Y);
            if (n != null) NodeMouseUp?.Invoke(this, new TreeNodeMouseEventArgs(n, e.Button, e.Clicks, e.Delta, e.X, e.Y));
        }

        protected override void OnMouseClick(MouseEventArgs e)
        {
            base.OnMouseClick(e);
            var n = RowAt(e.Y);
            if (n != null && !OnExpandButton(n, e.X)) NodeClick?.Invoke(this, new TreeNodeMouseEventArgs(n, e.Button, e.Clicks, e.Delta, e.X, e.Y));
        }

        protected override void OnMouseDoubleClick(MouseEventArgs e)
        {
            base.OnMouseDoubleClick(e);
            var n = RowAt(e.Y);
            if (n == null || OnExpandButton(n, e.X)) return;
            if (n.HasChildNodes && DoubleClickTogglesNode) n.Toggle();
            NodeDoubleClick?.Invoke(this, new TreeNodeMouseEventArgs(n, e.Button, e.Clicks, e.Delta, e.X, e.Y));
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var g = e.Graphics;
            int offset = HeaderHeight - _scroll.Value;
            using (var lines = new Pen(NodesConnector?.LineColor ?? SystemColors.ControlDark))
            {
                for (int r = 0; r < _rows.Count; r++)
                {
                    var n = _rows[r];
                    int top = _rowTops[r] + offset, h = RowHeight(n);
                    if (top + h < HeaderHeight || top > ClientSize.Height) continue;
                    bool selected = SelectedNodes.Contains(n);
                    if (selected) g.FillRectangle(SystemBrushes.Highlight, 0, top, ClientSize.Width, h);
                    if (OnExpandButton(n, n.Level * Indent))
                    {
                        var box = new Rectangle(n.Level * Indent + 2, top + (h - 9) / 2, 8, 8);
                        g.DrawRectangle(lines, box);
                        g.DrawLine(lines, box.Left + 2, box.Top + 4, box.Right - 2, box.Top + 4);
                        if (!n.Expanded) g.DrawLine(lines, box.Left + 4, box.Top + 2, box.Left + 4, box.Bottom - 2);
                    }
                    var fore = selected ? SystemColors.HighlightText : (NodeStyle != null && !NodeStyle.TextColor.IsEmpty ? NodeStyle.TextColor : ForeColor);
                    for (int i = 0; i < n.Cells.Count; i++)
                    {
                        var cell = n.Cells[i];
                        var b = CellBounds(n, i, top, h);
                        if (b.IsEmpty || cell.HostedControl != null) continue;
                        var img = i == 0 ? n.Image ?? cell.Image : cell.Image;
                        if (img != null) { g.DrawImage(img, b.X, b.Y + (h - img.Height) / 2, img.Width, img.Height); b.X += img.Width + 2; b.Width -= img.Width + 2; }
                        TextRenderer.DrawText(g, cell.Text, Font, b, fore, TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix);
                    }
                }
            }
            if (HeaderHeight > 0)
            {
                g.FillRectangle(SystemBrushes.Control, 0, 0, ClientSize.Width, HeaderHeight);
                int x = 0;
                foreach (var col in Columns)
                {
                    if (!col.Visible) continue;
                    var r = new Rectangle(x, 0, col.Width.Absolute, HeaderHeight);
                    TextRenderer.DrawText(g, col.Text, Font, r, SystemColors.ControlText, TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
                    g.DrawLine(SystemPens.ControlDark, r.Right - 1, 2, r.Right - 1, HeaderHeight - 3);
                    x += col.Width.Absolute;
                }
                g.DrawLine(SystemPens.ControlDark, 0, HeaderHeight - 1, ClientSize.Width, HeaderHeight - 1);
            }
        }
    }
}

namespace DevComponents.AdvTree.Display { internal static class NamespaceMarker { } }
