// Stand-in for the DevComponents.AdvTree.AdvTree control: a tree whose nodes show their cells in
// columns under a header row. It draws the visible nodes (expand buttons, check boxes, images,
// selection), and turns mouse and keys into the AdvTree events: node click/double-click/
// mouse down/up, expand/collapse (cancellable BeforeExpand), check changes (AfterCheck),
// selection (AfterNodeSelect), header presses (ColumnHeaderMouseDown) and cell editing
// (AfterCellEdit). It is the INodeNotify listener (the library's interface from
// 012_DevComponents/src/DevComponents/AdvTree) of the nodes it holds.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DevComponents.DotNetBar;

namespace DevComponents.AdvTree
{
    public class AdvTree : ScrollableControl, ISupportInitialize, INodeNotify
    {
        private int _updating;
        private bool _layoutDirty = true;
        private readonly List<Row> _rows = new List<Row>();
        private int _contentHeight, _contentWidth;
        private TextBox _editor;
        private Cell _editCell;
        private Node _anchor;

        private class Row { public Node Node; public int Y; public int Height; }

        public AdvTree()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw
                     | ControlStyles.UserPaint | ControlStyles.Selectable | ControlStyles.StandardClick | ControlStyles.StandardDoubleClick, true);
            BackColor = SystemColors.Window;
            AutoScroll = true;
            Nodes = new NodeCollection(true) { OwnerTree = this };
            SelectedNodes = new NodeCollection(false);
            Columns = new ColumnHeaderCollection { Tree = this };
        }

        // ---- events ----
        public event CellEditEventHandler AfterCellEdit;
        public event AdvTreeCellEventHandler AfterCheck;
        public event AdvTreeNodeEventHandler AfterExpand;
        public event AdvTreeNodeEventHandler AfterNodeSelect;
        public event AdvTreeNodeCancelEventHandler BeforeExpand;
        public event MouseEventHandler ColumnHeaderMouseDown;
        public event TreeNodeMouseEventHandler NodeClick;
        public event TreeNodeMouseEventHandler NodeDoubleClick;
        public event TreeNodeMouseEventHandler NodeMouseDown;
        public event TreeNodeMouseEventHandler NodeMouseUp;

        // ---- settings kept as given ----
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public bool CellEdit { get; set; }
        public bool ColumnsVisible { get => _columnsVisible; set { _columnsVisible = value; ModelChanged(true); } }
        private bool _columnsVisible = true;
        public bool DoubleClickTogglesNode { get; set; } = true;
        public bool DragDropEnabled { get; set; } = true;
        public bool DragDropNodeCopyEnabled { get; set; } = true;
        public int DropAsChildOffset { get; set; } = 10;
        public Color ExpandBorderColor { get; set; } = SystemColors.ControlDark;
        public Size ExpandButtonSize { get; set; } = new Size(9, 9);
        public int ExpandWidth { get => _expandWidth; set { _expandWidth = Math.Max(0, value); ModelChanged(true); } }
        private int _expandWidth = 14;
        public bool GridColumnLines { get; set; } = true;
        public bool GridRowLines { get; set; }
        public bool HotTracking { get; set; }
        public int Indent { get => _indent; set { _indent = Math.Max(0, value); ModelChanged(true); } }
        private int _indent = 16;
        /// <summary>Kept as given; nothing checks it.</summary>
        public string LicenseKey { get; set; } = "";
        public bool MultiNodeDragCountVisible { get; set; }
        public bool MultiNodeDragDropAllowed { get; set; }
        public bool MultiSelect { get; set; }
        public eMultiSelectRule MultiSelectRule { get; set; } = eMultiSelectRule.SameParent;
        public NodeConnector NodesConnector { get; set; }
        public ElementStyle NodeStyle { get; set; }
        public string PathSeparator { get; set; } = "\\";
        public eSelectionStyle SelectionBoxStyle { get; set; }
        public ElementStyleCollection Styles { get; } = new ElementStyleCollection();

        public NodeCollection Nodes { get; }
        public ColumnHeaderCollection Columns { get; }
        public NodeCollection SelectedNodes { get; }
        internal Cell MouseOverCell { get; private set; }

        public Node SelectedNode
        {
            get => SelectedNodes.Count > 0 ? SelectedNodes[0] : null;
            set => SelectNode(value, eTreeAction.Code);
        }

        /// <summary>Index of the selected node among the top-level nodes; -1 when none is selected there.</summary>
        public int SelectedIndex
        {
            get => SelectedNode == null ? -1 : Nodes.IndexOf(SelectedNode);
            set => SelectedNode = value >= 0 && value < Nodes.Count ? Nodes[value] : null;
        }

        // ---- update batching ----
        public void BeginUpdate() => _updating++;
        public void EndUpdate() => EndUpdate(true);
        public void EndUpdate(bool performLayoutAndRefresh)
        {
            if (_updating > 0) _updating--;
            if (_updating == 0 && performLayoutAndRefresh) RecalcLayout();
        }
        public void BeginInit() => BeginUpdate();
        public void EndInit() => EndUpdate();

        public void RecalcLayout()
        {
            _layoutDirty = true;
            EnsureLayout();
            Invalidate();
        }

        internal void ModelChanged(bool layout)
        {
            // Layout is worked out when next painted or hit-tested, so adding many nodes stays cheap.
            if (layout) _layoutDirty = true;
            if (_updating == 0) Invalidate();
        }

        // ---- lookups ----
        /// <summary>The first node, at any depth, whose Name equals the given name.</summary>
        public Node FindNodeByName(string name) => FindByName(Nodes, name);
        private static Node FindByName(NodeCollection nodes, string name)
        {
            foreach (Node n in nodes)
            {
                if (n.Name == name) return n;
                var f = FindByName(n.Nodes, name);
                if (f != null) return f;
            }
            return null;
        }

        /// <summary>The cell under a point of the control (column by x, row by y), or null.</summary>
        public Cell GetCellAt(int x, int y)
        {
            var row = RowAt(y);
            if (row == null) return null;
            int col = ColumnAt(x);
            if (col < 0) col = 0;
            return col < row.Node.Cells.Count ? row.Node.Cells[col] : null;
        }

        // ---- node notifications ----
        void INodeNotify.ExpandedChanged(Node node) => ModelChanged(true);
        void INodeNotify.OnBeforeExpand(AdvTreeNodeCancelEventArgs e) => BeforeExpand?.Invoke(this, e);
        void INodeNotify.OnBeforeCollapse(AdvTreeNodeCancelEventArgs e) { }
        void INodeNotify.OnAfterExpand(AdvTreeNodeEventArgs e) => AfterExpand?.Invoke(this, e);
        void INodeNotify.OnAfterCollapse(AdvTreeNodeEventArgs e)
        {
            // A collapsed node's hidden descendants leave the selection.
            bool changed = false;
            foreach (var n in new List<Node>(Enumerate(SelectedNodes)))
                if (IsDescendant(n, e.Node)) { SelectedNodes.Remove(n); changed = true; }
            if (changed) AfterNodeSelect?.Invoke(this, new AdvTreeNodeEventArgs(eTreeAction.Code, SelectedNode));
        }

        internal void RaiseAfterCheck(AdvTreeCellEventArgs e) => AfterCheck?.Invoke(this, e);

        internal void NodeAdded(Node node)
        {
            AttachHosted(node);
            ModelChanged(true);
        }

        internal void NodeRemoved(Node node)
        {
            DetachHosted(node);
            bool changed = false;
            foreach (var n in new List<Node>(Enumerate(SelectedNodes)))
                if (n == node || IsDescendant(n, node)) { SelectedNodes.Remove(n); changed = true; }
            if (_editCell != null && (_editCell.Parent == node || IsDescendant(_editCell.Parent, node))) EndEdit(false);
            if (changed) AfterNodeSelect?.Invoke(this, new AdvTreeNodeEventArgs(eTreeAction.Code, SelectedNode));
            ModelChanged(true);
        }

        internal void HostedControlChanged(Node node, Control old)
        {
            if (old != null && Controls.Contains(old)) Controls.Remove(old);
            if (node.HostedControl != null && !Controls.Contains(node.HostedControl)) Controls.Add(node.HostedControl);
        }

        private void AttachHosted(Node node)
        {
            if (node.HostedControl != null && !Controls.Contains(node.HostedControl)) Controls.Add(node.HostedControl);
            foreach (Node c in node.Nodes) AttachHosted(c);
        }

        private void DetachHosted(Node node)
        {
            if (node.HostedControl != null && Controls.Contains(node.HostedControl)) Controls.Remove(node.HostedControl);
            foreach (Node c in node.Nodes) DetachHosted(c);
        }

        private static bool IsDescendant(Node n, Node ancestor)
        {
            for (var p = n?.Parent; p != null; p = p.Parent) if (p == ancestor) return true;
            return false;
        }

        private static IEnumerable<Node> Enumerate(NodeCollection c) { foreach (Node n in c) yield return n; }

        // ---- selection ----
        private void SelectNode(Node node, eTreeAction action)
        {
            if (node != null && node.TreeControl != this) return;
            if (SelectedNodes.Count == (node == null ? 0 : 1) && (node == null || SelectedNodes[0] == node)) return;
            SelectedNodes.Clear();
            if (node != null) SelectedNodes.Add(node);
            _anchor = node;
            if (node != null) ScrollIntoView(node);
            Invalidate();
            AfterNodeSelect?.Invoke(this, new AdvTreeNodeEventArgs(action, node));
        }

        private void ToggleInSelection(Node node, eTreeAction action)
        {
            if (SelectedNodes.Contains(node)) SelectedNodes.Remove(node);
            else
            {
                if (MultiSelectRule == eMultiSelectRule.SameParent && SelectedNodes.Count > 0 && SelectedNodes[0].Parent != node.Parent)
                    SelectedNodes.Clear();
                SelectedNodes.Add(node);
            }
            _anchor = node;
            Invalidate();
            AfterNodeSelect?.Invoke(this, new AdvTreeNodeEventArgs(action, node));
        }

        // ---- layout ----
        private int HeaderHeight => _columnsVisible && Columns.Count > 0 ? Font.Height + 8 : 0;
        private int DefaultRowHeight => Font.Height + 6;

        private void EnsureLayout()
        {
            if (!_layoutDirty) return;
            _layoutDirty = false;
            _rows.Clear();
            int y = 0;
            AddRows(Nodes, ref y);
            _contentHeight = y + HeaderHeight;
            _contentWidth = 0;
            foreach (var w in ColumnWidths()) _contentWidth += w;
            AutoScrollMinSize = new Size(Columns.Count > 0 ? _contentWidth : 0, _contentHeight);
            PlaceChildren();
        }

        private void AddRows(NodeCollection nodes, ref int y)
        {
            foreach (Node n in nodes)
            {
                if (!n.Visible) { HideHosted(n); continue; }
                int h = DefaultRowHeight;
                if (n.Image != null) h = Math.Max(h, n.Image.Height + 2);
                foreach (Cell c in n.Cells) if (c.Images.Image != null) h = Math.Max(h, c.Images.Image.Height + 2);
                if (n.HostedControl != null) h = Math.Max(h, n.HostedControl.Height + 2);
                _rows.Add(new Row { Node = n, Y = y, Height = h });
                y += h;
                if (n.Expanded) AddRows(n.Nodes, ref y);
                else foreach (Node c in n.Nodes) HideHosted(c);
            }
        }

        private static void HideHosted(Node n)
        {
            if (n.HostedControl != null) n.HostedControl.Visible = false;
            foreach (Node c in n.Nodes) HideHosted(c);
        }

        /// <summary>Widths of the columns (0 for hidden ones); one full-width column when none are defined.</summary>
        private int[] ColumnWidths() => ColumnWidths(Columns);
        private int[] ColumnWidths(ColumnHeaderCollection columns)
        {
            int client = Math.Max(0, ClientSize.Width);
            if (columns.Count == 0) return new[] { client };
            var widths = new int[columns.Count];
            int total = 0, stretch = -1;
            for (int i = 0; i < columns.Count; i++)
            {
                var c = columns[i];
                if (!c.Visible) continue;
                int w;
                if (c.Width.Relative > 0) w = client * c.Width.Relative / 100;
                else if (c.Width.AutoSize) w = MeasureColumn(c, c.Width.AutoSizeMinHeader);
                else w = c.Width.Absolute > 0 ? c.Width.Absolute : 100;
                widths[i] = w;
                total += w;
                if (c.StretchToFill) stretch = i;
            }
            if (stretch >= 0 && total < client) widths[stretch] += client - total;
            return widths;
        }

        internal int MeasureColumn(ColumnHeader column, bool includeHeader)
        {
            int index = column.Index, w = 20;
            using (var g = CreateGraphics())
            {
                if (includeHeader) w = Math.Max(w, TextRenderer.MeasureText(g, column.Text, Font).Width + 16);
                MeasureNodes(g, column.Collection?.OwnerNode?.Nodes ?? Nodes, index, ref w);
            }
            return w;
        }

        private void MeasureNodes(Graphics g, NodeCollection nodes, int index, ref int w)
        {
            foreach (Node n in nodes)
            {
                if (index < n.Cells.Count)
                {
                    int extra = index == 0 ? CellLeadWidth(n) : 0;
                    w = Math.Max(w, TextRenderer.MeasureText(g, n.Cells[index].Text, Font).Width + 8 + extra);
                }
                if (n.Expanded) MeasureNodes(g, n.Nodes, index, ref w);
            }
        }

        private bool ShowsExpander(Node n) =>
            n.ExpandVisibility == eNodeExpandVisibility.Visible || (n.ExpandVisibility == eNodeExpandVisibility.Auto && n.Nodes.Count > 0);

        private int IndentOf(Node n) => n.Level * _indent;

        /// <summary>Width taken in the first cell before the text: indent, expand button, check box, image.</summary>
        private int CellLeadWidth(Node n)
        {
            int w = IndentOf(n) + _expandWidth;
            if (n.CheckBoxVisible) w += 16;
            if (n.Image != null) w += n.Image.Width + 3;
            return w;
        }

        /// <summary>A row's cell widths: its parent's NodesColumns where it has them; with no columns at all, each cell as wide as it needs, side by side.</summary>
        private int[] CellWidths(Graphics g, Node n, int[] widths)
        {
            if (n.Parent != null && n.Parent.NodesColumns.Count > 0) return ColumnWidths(n.Parent.NodesColumns);
            if (Columns.Count > 0 || n.Cells.Count < 2) return widths;
            var w = new int[n.Cells.Count];
            for (int i = 0; i < w.Length; i++)
            {
                var c = n.Cells[i];
                w[i] = TextRenderer.MeasureText(g, c.Text, Font).Width + 8 + (i == 0 ? CellLeadWidth(n) : (c.CheckBoxVisible ? 18 : 0) + (c.Images.Image == null ? 0 : c.Images.Image.Width + 4));
            }
            return w;
        }

        private Row RowAt(int y)
        {
            EnsureLayout();
            int cy = y - HeaderHeight - AutoScrollPosition.Y;
            if (y < HeaderHeight) return null;
            foreach (var r in _rows) if (cy >= r.Y && cy < r.Y + r.Height) return r;
            return null;
        }

        private int ColumnAt(int x)
        {
            int cx = x - AutoScrollPosition.X, left = 0;
            var widths = ColumnWidths();
            for (int i = 0; i < widths.Length; i++)
            {
                if (widths[i] == 0) continue;
                if (cx >= left && cx < left + widths[i]) return i;
                left += widths[i];
            }
            return -1;
        }

        private Rectangle RowBounds(Row r) => new Rectangle(AutoScrollPosition.X, HeaderHeight + AutoScrollPosition.Y + r.Y, Math.Max(ClientSize.Width, _contentWidth), r.Height);

        private Rectangle CellBounds(Row r, int index)
        {
            var widths = ColumnWidths();
            int left = AutoScrollPosition.X;
            for (int i = 0; i < index && i < widths.Length; i++) left += widths[i];
            int w = index < widths.Length ? widths[index] : 0;
            var rb = RowBounds(r);
            return new Rectangle(left, rb.Y, w, rb.Height);
        }

        internal void ScrollIntoView(Node node)
        {
            if (_updating > 0) return;
            EnsureLayout();
            var r = _rows.Find(x => x.Node == node);
            if (r == null) return;
            int top = r.Y, bottom = r.Y + r.Height, view = ClientSize.Height - HeaderHeight, scroll = -AutoScrollPosition.Y;
            if (top < scroll) AutoScrollPosition = new Point(-AutoScrollPosition.X, top);
            else if (bottom > scroll + view) AutoScrollPosition = new Point(-AutoScrollPosition.X, bottom - view);
        }

        private void PlaceChildren()
        {
            foreach (var r in _rows)
            {
                var hc = r.Node.HostedControl;
                if (hc == null) continue;
                var cb = CellBounds(r, 0);
                int lead = CellLeadWidth(r.Node);
                hc.Location = new Point(cb.X + lead, cb.Y + 1);
                hc.Visible = true;
            }
            if (_editor != null && _editCell != null) PlaceEditor();
        }

        protected override void OnResize(EventArgs e) { base.OnResize(e); _layoutDirty = true; EnsureLayout(); Invalidate(); }
        protected override void OnFontChanged(EventArgs e) { base.OnFontChanged(e); ModelChanged(true); }
        protected override void OnScroll(ScrollEventArgs se) { base.OnScroll(se); PlaceChildren(); Invalidate(); }
        protected override void OnMouseWheel(MouseEventArgs e) { base.OnMouseWheel(e); PlaceChildren(); Invalidate(); }

        // ---- painting ----
        protected override void OnPaint(PaintEventArgs e)
        {
            EnsureLayout();
            var g = e.Graphics;
            Color back = BackgroundStyle.BackColor.IsEmpty ? BackColor : BackgroundStyle.BackColor;
            using (var b = new SolidBrush(back)) g.FillRectangle(b, ClientRectangle);
            var widths = ColumnWidths();
            int header = HeaderHeight;
            foreach (var r in _rows)
            {
                var rb = RowBounds(r);
                if (rb.Bottom < header || rb.Top > ClientSize.Height) continue;
                PaintRow(g, r, rb, widths);
            }
            if (header > 0) PaintHeader(g, widths, header);
            base.OnPaint(e);
        }

        private void PaintHeader(Graphics g, int[] widths, int height)
        {
            int left = AutoScrollPosition.X;
            g.FillRectangle(SystemBrushes.Control, 0, 0, ClientSize.Width, height);
            for (int i = 0; i < Columns.Count; i++)
            {
                if (widths[i] == 0) continue;
                var rect = new Rectangle(left, 0, widths[i], height);
                ControlPaint.DrawBorder3D(g, rect, Columns[i].IsMouseDown ? Border3DStyle.Sunken : Border3DStyle.RaisedInner);
                string text = Columns[i].Text;
                if (Columns[i].SortDirection == eSortDirection.Ascending) text += " \u25B2";
                else if (Columns[i].SortDirection == eSortDirection.Descending) text += " \u25BC";
                TextRenderer.DrawText(g, text, Font, Rectangle.Inflate(rect, -3, 0), SystemColors.ControlText,
                                      TextFormatFlags.Left | TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis | TextFormatFlags.SingleLine);
                left += widths[i];
            }
        }

        private void PaintRow(Graphics g, Row r, Rectangle rb, int[] widths)
        {
            var n = r.Node;
            bool selected = SelectedNodes.Contains(n);
            ElementStyle style = n.Style ?? NodeStyle;
            Color fore = style != null && !style.TextColor.IsEmpty ? style.TextColor : ForeColor;
            if (style != null && !style.BackColor.IsEmpty)
                using (var b = new SolidBrush(style.BackColor)) g.FillRectangle(b, rb);
            if (selected)
            {
                g.FillRectangle(Focused ? SystemBrushes.Highlight : SystemBrushes.ControlDark, rb);
                fore = SystemColors.HighlightText;
            }
            int left = rb.X;
            widths = CellWidths(g, n, widths);
            for (int i = 0; i < widths.Length; i++)
            {
                if (widths[i] == 0) continue;
                var cb = new Rectangle(left, rb.Y, widths[i], rb.Height);
                left += widths[i];
                if (i >= n.Cells.Count) continue;
                var cell = n.Cells[i];
                var cellFore = fore;
                if (!selected && cell.StyleNormal != null && !cell.StyleNormal.TextColor.IsEmpty) cellFore = cell.StyleNormal.TextColor;
                var text = cb;
                if (i == 0)
                {
                    int x = cb.X + IndentOf(n);
                    if (ShowsExpander(n) && _expandWidth > 0)
                    {
                        var box = ExpanderBox(x, rb);
                        g.FillRectangle(SystemBrushes.Window, box);
                        using (var p = new Pen(ExpandBorderColor.IsEmpty ? SystemColors.ControlDark : ExpandBorderColor)) g.DrawRectangle(p, box);
                        int my = box.Y + box.Height / 2, mx = box.X + box.Width / 2;
                        g.DrawLine(SystemPens.ControlText, box.X + 2, my, box.Right - 2, my);
                        if (!n.Expanded) g.DrawLine(SystemPens.ControlText, mx, box.Y + 2, mx, box.Bottom - 2);
                    }
                    x += _expandWidth;
                    if (n.CheckBoxVisible)
                    {
                        var cbx = new Rectangle(x, rb.Y + (rb.Height - 13) / 2, 13, 13);
                        if (n.CheckState == CheckState.Indeterminate) ControlPaint.DrawMixedCheckBox(g, cbx, ButtonState.Checked);
                        else ControlPaint.DrawCheckBox(g, cbx, n.CheckState == CheckState.Checked ? ButtonState.Checked : ButtonState.Normal);
                        x += 16;
                    }
                    if (n.Image != null)
                    {
                        g.DrawImage(n.Image, x, rb.Y + (rb.Height - n.Image.Height) / 2, n.Image.Width, n.Image.Height);
                        x += n.Image.Width + 3;
                    }
                    text = new Rectangle(x, cb.Y, Math.Max(0, cb.Right - x), cb.Height);
                    if (n.HostedControl != null) continue;
                }
                else if (cell.CheckBoxVisible)
                {
                    var cbx = new Rectangle(text.X + 2, rb.Y + (rb.Height - 13) / 2, 13, 13);
                    ControlPaint.DrawCheckBox(g, cbx, cell.CheckState == CheckState.Checked ? ButtonState.Checked : ButtonState.Normal);
                    text = new Rectangle(text.X + 18, text.Y, Math.Max(0, text.Width - 18), text.Height);
                }
                if (cell.Images.Image != null)
                {
                    var img = cell.Images.Image;
                    g.DrawImage(img, text.X + 1, rb.Y + (rb.Height - img.Height) / 2, img.Width, img.Height);
                    text = new Rectangle(text.X + img.Width + 4, text.Y, Math.Max(0, text.Width - img.Width - 4), text.Height);
                }
                if (cell == _editCell) continue;
                TextRenderer.DrawText(g, cell.Text, Font, Rectangle.Inflate(text, -2, 0), cellFore,
                                      TextFormatFlags.Left | TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis | TextFormatFlags.SingleLine | TextFormatFlags.NoPrefix);
                if (GridColumnLines && Columns.Count > 0) g.DrawLine(SystemPens.ControlLight, cb.Right - 1, cb.Y, cb.Right - 1, cb.Bottom);
            }
            if (GridRowLines) g.DrawLine(SystemPens.ControlLight, rb.X, rb.Bottom - 1, rb.Right, rb.Bottom - 1);
        }

        private Rectangle ExpanderBox(int x, Rectangle rb)
        {
            var s = ExpandButtonSize.IsEmpty ? new Size(9, 9) : ExpandButtonSize;
            return new Rectangle(x + (_expandWidth - s.Width) / 2, rb.Y + (rb.Height - s.Height) / 2, s.Width, s.Height);
        }

        // ---- mouse ----
        private enum Part { None, Expander, CheckBox, Cell }

        private Part HitPart(Row r, int x)
        {
            var n = r.Node;
            int col = ColumnAt(x);
            if (col > 0) return Part.Cell;
            var cb = CellBounds(r, 0);
            int px = cb.X + IndentOf(n);
            if (ShowsExpander(n) && x >= px && x < px + _expandWidth) return Part.Expander;
            px += _expandWidth;
            if (n.CheckBoxVisible && x >= px && x < px + 16) return Part.CheckBox;
            return Part.Cell;
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            if (_editor != null) EndEdit(true);
            if (!Focused) Focus();
            base.OnMouseDown(e);
            if (e.Y < HeaderHeight)
            {
                int hcol = ColumnAt(e.X);
                for (int i = 0; i < Columns.Count; i++) Columns[i].IsMouseDown = i == hcol;
                Invalidate();
                if (hcol >= 0) ColumnHeaderMouseDown?.Invoke(Columns[hcol], e);
                return;
            }
            var row = RowAt(e.Y);
            if (row == null) return;
            var n = row.Node;
            var part = HitPart(row, e.X);
            int col = Math.Max(0, ColumnAt(e.X));
            MouseOverCell = col < n.Cells.Count ? n.Cells[col] : null;
            // Raised before the press changes the selection, so a handler sees whether the node was already selected.
            NodeMouseDown?.Invoke(this, new TreeNodeMouseEventArgs(n, e.Button, e.Clicks, e.X, e.Y, e.Delta));
            if (n.TreeControl != this) return;
            if (e.Button == MouseButtons.Left && part == Part.Expander) n.SetExpanded(!n.Expanded, eTreeAction.Mouse);
            else if (e.Button == MouseButtons.Left && part == Part.CheckBox) ToggleCheck(n.Cells[0], eTreeAction.Mouse);
            else if (MultiSelect && (ModifierKeys & Keys.Control) != 0 && e.Button == MouseButtons.Left) ToggleInSelection(n, eTreeAction.Mouse);
            else if (MultiSelect && (ModifierKeys & Keys.Shift) != 0 && _anchor != null && e.Button == MouseButtons.Left) SelectRange(_anchor, n);
            else if (!(e.Button == MouseButtons.Right && SelectedNodes.Contains(n))) SelectNode(n, eTreeAction.Mouse);
        }

        private void SelectRange(Node from, Node to)
        {
            EnsureLayout();
            int a = _rows.FindIndex(r => r.Node == from), b = _rows.FindIndex(r => r.Node == to);
            if (a < 0 || b < 0) { SelectNode(to, eTreeAction.Mouse); return; }
            SelectedNodes.Clear();
            for (int i = Math.Min(a, b); i <= Math.Max(a, b); i++)
            {
                var n = _rows[i].Node;
                if (MultiSelectRule == eMultiSelectRule.SameParent && n.Parent != to.Parent) continue;
                SelectedNodes.Add(n);
            }
            Invalidate();
            AfterNodeSelect?.Invoke(this, new AdvTreeNodeEventArgs(eTreeAction.Mouse, to));
        }

        private static void ToggleCheck(Cell cell, eTreeAction action)
        {
            CheckState next = cell.CheckState == CheckState.Unchecked ? CheckState.Checked
                            : cell.CheckState == CheckState.Checked && cell.CheckBoxThreeState ? CheckState.Indeterminate
                            : CheckState.Unchecked;
            cell.SetCheckState(next, action);
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            ColumnHeader pressed = null;
            foreach (ColumnHeader c in Columns) if (c.IsMouseDown) { pressed = c; c.IsMouseDown = false; }
            if (pressed != null) { Invalidate(); return; }
            var row = RowAt(e.Y);
            if (row != null) NodeMouseUp?.Invoke(this, new TreeNodeMouseEventArgs(row.Node, e.Button, e.Clicks, e.X, e.Y, e.Delta));
        }

        protected override void OnMouseClick(MouseEventArgs e)
        {
            base.OnMouseClick(e);
            var row = RowAt(e.Y);
            if (row != null) NodeClick?.Invoke(this, new TreeNodeMouseEventArgs(row.Node, e.Button, e.Clicks, e.X, e.Y, e.Delta));
        }

        protected override void OnMouseDoubleClick(MouseEventArgs e)
        {
            base.OnMouseDoubleClick(e);
            var row = RowAt(e.Y);
            if (row == null) return;
            if (HitPart(row, e.X) != Part.Cell) return;
            var n = row.Node;
            NodeDoubleClick?.Invoke(this, new TreeNodeMouseEventArgs(n, e.Button, e.Clicks, e.X, e.Y, e.Delta));
            if (DoubleClickTogglesNode && n.TreeControl == this && ShowsExpander(n)) n.SetExpanded(!n.Expanded, eTreeAction.Mouse);
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            var row = e.Y < HeaderHeight ? null : RowAt(e.Y);
            Cell over = null;
            if (row != null) { int col = Math.Max(0, ColumnAt(e.X)); if (col < row.Node.Cells.Count) over = row.Node.Cells[col]; }
            if (over != MouseOverCell) { MouseOverCell = over; if (HotTracking) Invalidate(); }
        }

        protected override void OnMouseLeave(EventArgs e) { base.OnMouseLeave(e); MouseOverCell = null; }
        protected override void OnGotFocus(EventArgs e) { base.OnGotFocus(e); Invalidate(); }
        protected override void OnLostFocus(EventArgs e) { base.OnLostFocus(e); Invalidate(); }

        // ---- keyboard ----
        protected override bool IsInputKey(Keys keyData)
        {
            switch (keyData & Keys.KeyCode)
            {
                case Keys.Up: case Keys.Down: case Keys.Left: case Keys.Right: case Keys.Home: case Keys.End: return true;
            }
            return base.IsInputKey(keyData);
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            if (e.Handled) return;
            EnsureLayout();
            var sel = SelectedNode;
            int i = sel == null ? -1 : _rows.FindIndex(r => r.Node == sel);
            switch (e.KeyCode)
            {
                case Keys.Down: if (i + 1 < _rows.Count) SelectNode(_rows[i + 1].Node, eTreeAction.Keyboard); e.Handled = true; break;
                case Keys.Up: if (i > 0) SelectNode(_rows[i - 1].Node, eTreeAction.Keyboard); else if (i < 0 && _rows.Count > 0) SelectNode(_rows[0].Node, eTreeAction.Keyboard); e.Handled = true; break;
                case Keys.Home: if (_rows.Count > 0) SelectNode(_rows[0].Node, eTreeAction.Keyboard); e.Handled = true; break;
                case Keys.End: if (_rows.Count > 0) SelectNode(_rows[_rows.Count - 1].Node, eTreeAction.Keyboard); e.Handled = true; break;
                case Keys.Right: if (sel != null && ShowsExpander(sel)) sel.SetExpanded(true, eTreeAction.Keyboard); e.Handled = true; break;
                case Keys.Left:
                    if (sel != null) { if (sel.Expanded) sel.SetExpanded(false, eTreeAction.Keyboard); else if (sel.Parent != null) SelectNode(sel.Parent, eTreeAction.Keyboard); }
                    e.Handled = true; break;
                case Keys.Space: if (sel != null && sel.CheckBoxVisible) { ToggleCheck(sel.Cells[0], eTreeAction.Keyboard); e.Handled = true; } break;
                case Keys.F2: if (sel != null && CellEdit) { EditCell(sel.Cells[0]); e.Handled = true; } break;
            }
        }

        // ---- cell editing ----
        /// <summary>Opens a text box over the cell; Enter (or leaving it) ends the edit and, when the text changed, raises AfterCellEdit; Escape cancels.</summary>
        internal void EditCell(Cell cell)
        {
            if (cell?.Parent == null || cell.Parent.TreeControl != this || !cell.Editable || cell == _editCell) return;
            if (_editor != null) EndEdit(true);
            for (var p = cell.Parent.Parent; p != null; p = p.Parent) p.Expand();
            ScrollIntoView(cell.Parent);
            _editCell = cell;
            _editor = new TextBox { Text = cell.Text, BorderStyle = BorderStyle.FixedSingle, Font = Font };
            _editor.KeyDown += (s, e) =>
            {
                if (e.KeyCode == Keys.Enter) { e.Handled = true; e.SuppressKeyPress = true; EndEdit(true); }
                else if (e.KeyCode == Keys.Escape) { e.Handled = true; e.SuppressKeyPress = true; EndEdit(false); }
            };
            _editor.LostFocus += (s, e) => { if (_editor == s) EndEdit(true); };
            Controls.Add(_editor);
            PlaceEditor();
            _editor.Focus();
            _editor.SelectAll();
            Invalidate();
        }

        private void EndEdit(bool commit)
        {
            var editor = _editor; var cell = _editCell;
            if (editor == null) return;
            _editor = null; _editCell = null;
            string newText = editor.Text;
            Controls.Remove(editor);
            editor.Dispose();
            if (commit && cell != null && newText != cell.Text)
            {
                var e = new CellEditEventArgs(cell, eTreeAction.Keyboard, newText);
                AfterCellEdit?.Invoke(this, e);
                if (!e.Cancel) cell.Text = e.NewText;
            }
            Invalidate();
            if (!Focused && CanFocus) Focus();
        }

        private void PlaceEditor()
        {
            var r = _rows.Find(x => x.Node == _editCell.Parent);
            if (r == null) return;
            int index = _editCell.Parent.Cells.IndexOf(_editCell);
            var cb = CellBounds(r, index);
            int lead = index == 0 ? CellLeadWidth(r.Node) : 0;
            _editor.Bounds = new Rectangle(cb.X + lead, cb.Y, Math.Max(40, cb.Width - lead), Math.Max(cb.Height, _editor.PreferredHeight));
        }
    }
}
