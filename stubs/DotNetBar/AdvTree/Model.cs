// Stand-in for the object model of DevComponents.AdvTree: Node, Cell, ColumnHeader (with its
// ColumnWidth), NodeConnector, the node/cell/column collections and the event-argument classes
// of the AdvTree events (the delegates themselves are the library's own files in
// 012_DevComponents/src/DevComponents/AdvTree, compiled beside this). A node's first cell holds
// its Text and check box; further cells fill the further columns.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using DevComponents.DotNetBar;

namespace DevComponents.AdvTree
{
    public class AdvTreeNodeEventArgs : EventArgs
    {
        public AdvTreeNodeEventArgs(eTreeAction action, Node node) { Action = action; Node = node; }
        public eTreeAction Action { get; }
        public Node Node { get; }
    }

    public class AdvTreeNodeCancelEventArgs : CancelEventArgs
    {
        public AdvTreeNodeCancelEventArgs(eTreeAction action, Node node) { Action = action; Node = node; }
        public eTreeAction Action { get; }
        public Node Node { get; }
    }

    public class AdvTreeCellEventArgs : EventArgs
    {
        public AdvTreeCellEventArgs(eTreeAction action, Cell cell) { Action = action; Cell = cell; }
        public eTreeAction Action { get; }
        public Cell Cell { get; }
    }

    public class CellEditEventArgs : EventArgs
    {
        public CellEditEventArgs(Cell cell, eTreeAction action, string newText) { Cell = cell; Action = action; NewText = newText; }
        public Cell Cell { get; }
        public eTreeAction Action { get; }
        /// <summary>The text typed; the cell still holds its old text while AfterCellEdit runs.</summary>
        public string NewText { get; set; }
        public bool Cancel { get; set; }
    }

    /// <summary>A mouse event on a node: the WinForms mouse data plus the node under the mouse.</summary>
    public class TreeNodeMouseEventArgs : MouseEventArgs
    {
        public TreeNodeMouseEventArgs(Node node, MouseButtons button, int clicks, int x, int y, int delta)
            : base(button, clicks, x, y, delta) { Node = node; }
        public Node Node { get; }
    }

    public class NodeConnector : Component
    {
        public NodeConnector() { }
        public Color LineColor { get; set; } = SystemColors.ControlDark;
        public DashStyle DashStyle { get; set; } = DashStyle.Dot;
    }

    public class CellImages
    {
        internal Cell Owner;
        private Image _image;
        public Image Image { get => _image; set { _image = value; Owner?.Changed(true); } }
    }

    public class Cell : Component
    {
        private string _text = "";
        private CheckState _checkState = CheckState.Unchecked;
        private bool _checkBoxVisible;

        public Cell() { Images = new CellImages { Owner = this }; }
        public Cell(string text) : this() { _text = text ?? ""; }

        public string Name { get; set; } = "";
        public object Tag { get; set; }
        public bool Editable { get; set; } = true;
        public CellImages Images { get; }
        public ElementStyle StyleNormal { get; set; }
        /// <summary>The node this cell belongs to.</summary>
        public Node Parent { get; internal set; }
        internal AdvTree Tree => Parent?.TreeControl;

        public string Text
        {
            get => _text;
            set { _text = value ?? ""; Changed(true); }
        }

        public bool CheckBoxVisible { get => _checkBoxVisible; set { _checkBoxVisible = value; Changed(true); } }
        public bool CheckBoxThreeState { get; set; }

        public CheckState CheckState
        {
            get => _checkState;
            set => SetCheckState(value, eTreeAction.Code);
        }

        public bool Checked
        {
            get => _checkState == CheckState.Checked;
            set => CheckState = value ? CheckState.Checked : CheckState.Unchecked;
        }

        internal void SetCheckState(CheckState value, eTreeAction action)
        {
            if (_checkState == value) return;
            _checkState = value;
            Changed(false);
            Tree?.RaiseAfterCheck(new AdvTreeCellEventArgs(action, this));
        }

        /// <summary>True while the mouse is over this cell.</summary>
        public bool IsMouseOver => Tree != null && Tree.MouseOverCell == this;
        /// <summary>True when the cell's node is selected.</summary>
        public bool IsSelected => Parent != null && Parent.IsSelected;

        internal void Changed(bool layout) => Tree?.ModelChanged(layout);
        public override string ToString() => _text;
    }

    public class CellCollection : CollectionBase
    {
        private readonly Node _owner;
        internal CellCollection(Node owner) { _owner = owner; }
        public Cell this[int index] => (Cell)List[index];
        public int Add(Cell cell) => List.Add(cell);
        public void AddRange(Cell[] cells) { foreach (var c in cells) List.Add(c); }
        public void Insert(int index, Cell cell) => List.Insert(index, cell);
        public void Remove(Cell cell) => List.Remove(cell);
        public int IndexOf(Cell cell) => List.IndexOf(cell);
        public bool Contains(Cell cell) => List.Contains(cell);
        protected override void OnInsertComplete(int index, object value) { ((Cell)value).Parent = _owner; _owner.Changed(true); }
        protected override void OnRemoveComplete(int index, object value) { ((Cell)value).Parent = null; _owner.Changed(true); }
        protected override void OnClearComplete() => _owner.Changed(true);
    }

    public class ColumnWidth
    {
        internal ColumnHeader Owner;
        private int _absolute, _relative;
        private bool _autoSize, _autoSizeMinHeader;
        /// <summary>Width in pixels.</summary>
        public int Absolute { get => _absolute; set { _absolute = Math.Max(0, value); Owner?.Changed(); } }
        /// <summary>Width as a percentage of the tree's width (used when set above zero).</summary>
        public int Relative { get => _relative; set { _relative = Math.Max(0, value); Owner?.Changed(); } }
        /// <summary>Width follows the widest cell text of the column.</summary>
        public bool AutoSize { get => _autoSize; set { _autoSize = value; Owner?.Changed(); } }
        /// <summary>With AutoSize, the column is never narrower than its header text.</summary>
        public bool AutoSizeMinHeader { get => _autoSizeMinHeader; set { _autoSizeMinHeader = value; Owner?.Changed(); } }
    }

    public class ColumnHeader : Component
    {
        private string _text = "";
        private bool _visible = true;
        internal ColumnHeaderCollection Collection;

        public ColumnHeader() { Width = new ColumnWidth { Owner = this }; }
        public ColumnHeader(string text) : this() { _text = text ?? ""; }

        public string Name { get; set; } = "";
        public object Tag { get; set; }
        public string Text { get => _text; set { _text = value ?? ""; Changed(); } }
        public bool Visible { get => _visible; set { _visible = value; Changed(); } }
        public bool StretchToFill { get; set; }
        public ColumnWidth Width { get; }
        public eSortDirection SortDirection { get; set; } = eSortDirection.None;
        /// <summary>True while the mouse button is held down on this header.</summary>
        public bool IsMouseDown { get; internal set; }
        /// <summary>Position of the column among its collection.</summary>
        public int Index => Collection == null ? -1 : Collection.IndexOf(this);

        internal AdvTree Tree => Collection?.Tree;

        /// <summary>A new header with this one's text, name and widths.</summary>
        public ColumnHeader Copy()
        {
            var c = new ColumnHeader(_text) { Name = Name, Tag = Tag, Visible = _visible, StretchToFill = StretchToFill };
            c.Width.Absolute = Width.Absolute; c.Width.Relative = Width.Relative;
            c.Width.AutoSize = Width.AutoSize; c.Width.AutoSizeMinHeader = Width.AutoSizeMinHeader;
            return c;
        }

        /// <summary>Sorts the nodes by this column's cell text, ascending first, then the other way on each call.</summary>
        public void Sort() => Sort(SortDirection == eSortDirection.Ascending);

        /// <summary>Sorts the nodes by this column's cell text: descending when true, else ascending.</summary>
        public void Sort(bool descending)
        {
            if (Collection == null) return;
            foreach (ColumnHeader c in Collection) if (c != this) c.SortDirection = eSortDirection.None;
            SortDirection = descending ? eSortDirection.Descending : eSortDirection.Ascending;
            NodeCollection nodes = Collection.OwnerNode != null ? Collection.OwnerNode.Nodes : Collection.Tree?.Nodes;
            if (nodes == null) return;
            int index = Index;
            Comparison<Node> cmp = (a, b) => string.Compare(a.CellText(index), b.CellText(index), StringComparison.CurrentCultureIgnoreCase);
            if (descending) { var asc = cmp; cmp = (a, b) => asc(b, a); }
            nodes.SortWith(cmp, Collection.OwnerNode == null);
        }

        /// <summary>Sets the width to fit the widest text of the column (and its header).</summary>
        public void AutoSize()
        {
            var tree = Tree;
            if (tree == null) return;
            Width.Absolute = tree.MeasureColumn(this, true);
        }

        internal void Changed() => Tree?.ModelChanged(true);
        public override string ToString() => _text;
    }

    public class ColumnHeaderCollection : CollectionBase
    {
        internal AdvTree Tree { get; set; }
        internal Node OwnerNode { get; set; }
        internal ColumnHeaderCollection() { }
        public ColumnHeader this[int index] => (ColumnHeader)List[index];
        public int Add(ColumnHeader column) => List.Add(column);
        public void Insert(int index, ColumnHeader column) => List.Insert(index, column);
        public void Remove(ColumnHeader column) => List.Remove(column);
        public int IndexOf(ColumnHeader column) => List.IndexOf(column);
        public bool Contains(ColumnHeader column) => List.Contains(column);
        protected override void OnInsertComplete(int index, object value) { ((ColumnHeader)value).Collection = this; Tree?.ModelChanged(true); }
        protected override void OnRemoveComplete(int index, object value) { ((ColumnHeader)value).Collection = null; Tree?.ModelChanged(true); }
        protected override void OnClearComplete() => Tree?.ModelChanged(true);
    }

    public class NodeCollection : CollectionBase
    {
        private readonly bool _owning;
        internal AdvTree OwnerTree { get; set; }
        internal Node OwnerNode { get; set; }
        internal NodeCollection(bool owning) { _owning = owning; }

        public Node this[int index] => (Node)List[index];
        public int Add(Node node) => List.Add(node);
        public void AddRange(Node[] nodes) { foreach (var n in nodes) List.Add(n); }
        public void Insert(int index, Node node) => List.Insert(index, node);
        public void Remove(Node node) { if (List.Contains(node)) List.Remove(node); }
        public int IndexOf(Node node) => List.IndexOf(node);
        public bool Contains(Node node) => List.Contains(node);
        public void CopyTo(Node[] array, int index) => List.CopyTo(array, index);

        internal AdvTree Tree => OwnerTree ?? OwnerNode?.TreeControl;

        /// <summary>Nodes whose Name equals the key (ignoring case); with searchAllChildren, at any depth.</summary>
        public Node[] Find(string key, bool searchAllChildren)
        {
            var found = new List<Node>();
            Find(key, searchAllChildren, found);
            return found.ToArray();
        }

        private void Find(string key, bool deep, List<Node> found)
        {
            foreach (Node n in List)
            {
                if (string.Equals(n.Name, key, StringComparison.OrdinalIgnoreCase)) found.Add(n);
                if (deep) n.Nodes.Find(key, true, found);
            }
        }

        /// <summary>Sorts the nodes by their text, ascending.</summary>
        public void Sort() => SortWith((a, b) => string.Compare(a.Text, b.Text, StringComparison.CurrentCultureIgnoreCase), false);

        internal void SortWith(Comparison<Node> comparison, bool deep)
        {
            var items = new List<Node>();
            foreach (Node n in InnerList) items.Add(n);
            // A stable sort, so equal keys keep their order.
            var keyed = new List<KeyValuePair<int, Node>>();
            for (int i = 0; i < items.Count; i++) keyed.Add(new KeyValuePair<int, Node>(i, items[i]));
            keyed.Sort((x, y) => { int c = comparison(x.Value, y.Value); return c != 0 ? c : x.Key.CompareTo(y.Key); });
            InnerList.Clear();
            foreach (var kv in keyed) InnerList.Add(kv.Value);
            if (deep) foreach (Node n in items) if (n.Nodes.Count > 0) n.Nodes.SortWith(comparison, true);
            Tree?.ModelChanged(true);
        }

        protected override void OnInsert(int index, object value)
        {
            if (!(value is Node node)) throw new ArgumentException("Node expected");
            if (_owning && node.ParentCollection != null && node.ParentCollection != this) node.ParentCollection.Remove(node);
        }

        protected override void OnInsertComplete(int index, object value)
        {
            if (!_owning) return;
            var node = (Node)value;
            node.ParentCollection = this;
            node.SetParent(OwnerNode);
            Tree?.NodeAdded(node);
        }

        protected override void OnRemoveComplete(int index, object value)
        {
            if (!_owning) return;
            var node = (Node)value;
            var tree = Tree;
            node.ParentCollection = null;
            node.SetParent(null);
            tree?.NodeRemoved(node);
        }

        private Node[] _clearing;
        protected override void OnClear() { if (_owning) { _clearing = new Node[Count]; InnerList.CopyTo(_clearing); } }
        protected override void OnClearComplete()
        {
            if (!_owning || _clearing == null) return;
            var tree = Tree;
            foreach (var n in _clearing) { n.ParentCollection = null; n.SetParent(null); tree?.NodeRemoved(n); }
            _clearing = null;
        }
    }

    public class Node : Component
    {
        private bool _expanded, _visible = true;
        private Node _parent;
        private Image _image;
        private ElementStyle _style;
        private Control _hosted;
        private eNodeExpandVisibility _expandVisibility = eNodeExpandVisibility.Auto;

        public Node()
        {
            Cells = new CellCollection(this);
            Cells.Add(new Cell());
            Nodes = new NodeCollection(true) { OwnerNode = this };
            NodesColumns = new ColumnHeaderCollection { OwnerNode = this };
        }
        public Node(string text) : this() { Cells[0].Text = text ?? ""; }

        public CellCollection Cells { get; }
        public NodeCollection Nodes { get; }
        /// <summary>Column headers over this node's child nodes.</summary>
        public ColumnHeaderCollection NodesColumns { get; }
        internal NodeCollection ParentCollection { get; set; }

        public string Name { get; set; } = "";
        public object Tag { get; set; }
        public object DataKey { get; set; }
        public string TagString { get; set; } = "";
        public eCellPartAlignment ImageAlignment { get; set; }

        public string Text { get => Cells[0].Text; set => Cells[0].Text = value; }
        public Image Image { get => _image; set { _image = value; Changed(true); } }
        public ElementStyle Style { get => _style; set { _style = value; Changed(false); } }
        public bool Visible { get => _visible; set { _visible = value; Changed(true); } }
        public eNodeExpandVisibility ExpandVisibility { get => _expandVisibility; set { _expandVisibility = value; Changed(true); } }

        /// <summary>A control shown in the node's row, in place of its first cell's text.</summary>
        public Control HostedControl
        {
            get => _hosted;
            set { var old = _hosted; _hosted = value; TreeControl?.HostedControlChanged(this, old); Changed(true); }
        }

        public bool CheckBoxVisible { get => Cells[0].CheckBoxVisible; set => Cells[0].CheckBoxVisible = value; }
        public bool CheckBoxThreeState { get => Cells[0].CheckBoxThreeState; set => Cells[0].CheckBoxThreeState = value; }
        public CheckState CheckState { get => Cells[0].CheckState; set => Cells[0].CheckState = value; }
        public bool Checked { get => Cells[0].Checked; set => Cells[0].Checked = value; }

        public Node Parent => _parent;
        public bool HasChildNodes => Nodes.Count > 0;
        public int Index => ParentCollection == null ? -1 : ParentCollection.IndexOf(this);
        public int Level { get { int l = 0; for (var p = _parent; p != null; p = p.Parent) l++; return l; } }
        public bool IsSelected => TreeControl != null && TreeControl.SelectedNodes.Contains(this);

        /// <summary>The tree the node is in (through its top-level ancestor), or null.</summary>
        public AdvTree TreeControl
        {
            get { var n = this; while (n._parent != null) n = n._parent; return n.ParentCollection?.OwnerTree; }
        }

        /// <summary>The texts of the nodes from the root down to this one, joined by the tree's PathSeparator.</summary>
        public string FullPath
        {
            get
            {
                string sep = TreeControl?.PathSeparator ?? "\\";
                var parts = new List<string>();
                for (var n = this; n != null; n = n._parent) parts.Insert(0, n.Text);
                return string.Join(sep, parts.ToArray());
            }
        }

        public bool Expanded
        {
            get => _expanded;
            set => SetExpanded(value, eTreeAction.Code);
        }

        public void Expand() => SetExpanded(true, eTreeAction.Code);
        public void Expand(eTreeAction action) => SetExpanded(true, action);

        internal void SetExpanded(bool value, eTreeAction action)
        {
            if (_expanded == value) return;
            INodeNotify tree = TreeControl;
            if (tree != null)
            {
                var ce = new AdvTreeNodeCancelEventArgs(action, this);
                if (value) tree.OnBeforeExpand(ce); else tree.OnBeforeCollapse(ce);
                if (ce.Cancel) return;
            }
            _expanded = value;
            if (tree != null)
            {
                tree.ExpandedChanged(this);
                var e = new AdvTreeNodeEventArgs(action, this);
                if (value) tree.OnAfterExpand(e); else tree.OnAfterCollapse(e);
            }
        }

        /// <summary>Opens the first cell for editing in the tree.</summary>
        public void BeginEdit() => TreeControl?.EditCell(Cells[0]);

        /// <summary>Takes the node out of its parent (or the tree).</summary>
        public void Remove() => ParentCollection?.Remove(this);

        /// <summary>Expands the ancestors and scrolls the node into view.</summary>
        public void EnsureVisible()
        {
            for (var p = _parent; p != null; p = p._parent) p.Expand();
            TreeControl?.ScrollIntoView(this);
        }

        internal void SetParent(Node parent) => _parent = parent;
        internal string CellText(int index) => index >= 0 && index < Cells.Count ? Cells[index].Text : "";
        internal void Changed(bool layout) => TreeControl?.ModelChanged(layout);
        public override string ToString() => Text;
    }
}
