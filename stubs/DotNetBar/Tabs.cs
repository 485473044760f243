// Stand-in for DevComponents.DotNetBar's TabControl, TabControlPanel, TabItem and the tab
// collection: a strip of tab buttons over the panels; the panel attached to the selected tab is
// shown and the others are hidden.
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class TabItem : Component
    {
        private string _text = "";
        private bool _visible = true;
        private Image _image;
        public TabItem() { }
        public TabItem(IContainer container) : this() { container?.Add(this); }
        internal TabControl Owner { get; set; }
        public string Name { get; set; } = "";
        public Control AttachedControl { get; set; }
        public string Text { get => _text; set { _text = value ?? ""; Owner?.RefreshStrip(); } }
        public Image Image { get => _image; set { _image = value; Owner?.RefreshStrip(); } }
        public bool Visible { get => _visible; set { _visible = value; Owner?.TabVisibilityChanged(this); } }
        public object Tag { get; set; }
    }

    public class TabsCollection : CollectionBase
    {
        private readonly TabControl _owner;
        internal TabsCollection(TabControl owner) { _owner = owner; }
        public TabItem this[int index] => (TabItem)List[index];
        public void Add(TabItem tab) => List.Add(tab);
        public void Remove(TabItem tab) => List.Remove(tab);
        public int IndexOf(TabItem tab) => List.IndexOf(tab);
        public bool Contains(TabItem tab) => List.Contains(tab);
        protected override void OnInsertComplete(int index, object value)
        {
            ((TabItem)value).Owner = _owner;
            _owner.TabsChanged();
        }
        protected override void OnRemoveComplete(int index, object value) => _owner.TabsChanged();
        protected override void OnClearComplete() => _owner.TabsChanged();
    }

    public class TabControlPanel : Panel
    {
        public ItemStyle Style { get; } = new ItemStyle();
        public TabItem TabItem { get; set; }

        protected override void OnPaintBackground(PaintEventArgs e)
        {
            if (Style.BackColor1.Color.IsEmpty) { base.OnPaintBackground(e); return; }
            using (var b = new SolidBrush(Style.BackColor1.Color)) e.Graphics.FillRectangle(b, ClientRectangle);
        }
    }

    public class TabControl : Control, ISupportInitialize
    {
        private const int StripHeight = 24;
        private readonly FlowLayoutPanel _strip = new FlowLayoutPanel { WrapContents = false, Margin = Padding.Empty, Padding = Padding.Empty };
        private TabItem _selected;
        private int _init;

        public TabControl()
        {
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            Tabs = new TabsCollection(this);
            Controls.Add(_strip);
        }

        public TabsCollection Tabs { get; }
        public bool CanReorderTabs { get; set; }
        public Font SelectedTabFont { get; set; }
        public eTabStripStyle Style { get; set; }
        public eTabLayoutType TabLayoutType { get; set; }

        public TabItem SelectedTab
        {
            get => _selected;
            set
            {
                if (value != null && !Tabs.Contains(value)) return;
                _selected = value;
                ShowSelected();
            }
        }

        public int SelectedTabIndex
        {
            get => _selected == null ? -1 : Tabs.IndexOf(_selected);
            set
            {
                if (_init > 0 && value >= Tabs.Count) { _pendingIndex = value; return; }
                SelectedTab = value >= 0 && value < Tabs.Count ? Tabs[value] : null;
            }
        }
        private int _pendingIndex = -1;

        public override Rectangle DisplayRectangle
        {
            get { var r = ClientRectangle; r.Y += StripHeight; r.Height = Math.Max(0, r.Height - StripHeight); return r; }
        }

        public void BeginInit() => _init++;
        public void EndInit()
        {
            if (_init > 0 && --_init == 0)
            {
                if (_pendingIndex >= 0) { int i = _pendingIndex; _pendingIndex = -1; SelectedTabIndex = i; }
                if (_selected == null && Tabs.Count > 0) _selected = Tabs[0];
                RefreshStrip();
                ShowSelected();
            }
        }

        internal void TabsChanged()
        {
            if (_selected != null && !Tabs.Contains(_selected)) _selected = null;
            if (_init > 0) return;
            if (_selected == null && Tabs.Count > 0) _selected = Tabs[0];
            RefreshStrip();
            ShowSelected();
        }

        /// <summary>A hidden tab cannot stay selected: the first visible tab takes its place.</summary>
        internal void TabVisibilityChanged(TabItem tab)
        {
            if (_init == 0 && tab == _selected && !tab.Visible)
            {
                TabItem next = null;
                foreach (TabItem t in Tabs) if (t.Visible) { next = t; break; }
                SelectedTab = next;
                return;
            }
            RefreshStrip();
        }

        internal void RefreshStrip()
        {
            if (_init > 0) return;
            _strip.SuspendLayout();
            _strip.Controls.Clear();
            foreach (TabItem t in Tabs)
            {
                if (!t.Visible) continue;
                var tab = t;
                var b = new Button
                {
                    Text = t.Text, Image = t.Image, AutoSize = true, Height = StripHeight - 2, Margin = new Padding(0, 0, 1, 0),
                    TextImageRelation = TextImageRelation.ImageBeforeText, FlatStyle = t == _selected ? FlatStyle.Standard : FlatStyle.Flat,
                    Font = t == _selected && SelectedTabFont != null ? SelectedTabFont : Font, Tag = t,
                };
                b.Click += (s, e) => SelectedTab = tab;
                _strip.Controls.Add(b);
            }
            _strip.ResumeLayout();
        }

        private void ShowSelected()
        {
            foreach (TabItem t in Tabs)
                if (t.AttachedControl != null) t.AttachedControl.Visible = t == _selected;
            if (_selected?.AttachedControl != null) _selected.AttachedControl.BringToFront();
            RefreshStrip();
        }

        protected override void OnLayout(LayoutEventArgs levent)
        {
            _strip.SetBounds(0, 0, Width, StripHeight);
            base.OnLayout(levent);
        }
    }
}
