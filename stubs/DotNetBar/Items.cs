// Stand-in for DevComponents.DotNetBar's items and the bars that hold them: BaseItem, ButtonItem,
// ComboBoxItem, ItemContainer, the sub-item collection, Bar, ContextMenuBar and ItemPanel.
// Items are not controls: a bar or panel shows them (buttons, combo boxes), and a ButtonItem's
// sub-items pop up as a context menu whose entries raise each item's Click.
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class BaseItem : Component
    {
        public BaseItem() { SubItems = new SubItemsCollection(); }
        public string Name { get; set; } = "";
        public virtual string Text { get; set; } = "";
        public bool GlobalItem { get; set; } = true;
        public SubItemsCollection SubItems { get; }
        public event EventHandler Click;

        /// <summary>Raises Click, as a click on the item does.</summary>
        public virtual void RaiseClick() => OnClick(EventArgs.Empty);
        protected virtual void OnClick(EventArgs e) => Click?.Invoke(this, e);

        /// <summary>The control that shows this item inside a bar or panel.</summary>
        internal virtual Control CreateControl()
        {
            var b = new Button { Text = Text, AutoSize = true };
            b.Click += (s, e) => RaiseClick();
            return b;
        }
    }

    public class SubItemsCollection : CollectionBase
    {
        internal SubItemsCollection() { }
        internal event EventHandler Changed;

        public BaseItem this[int index] => (BaseItem)List[index];
        public int Add(BaseItem item) => List.Add(item);
        public void AddRange(BaseItem[] items) { foreach (var i in items) List.Add(i); }

        protected override void OnInsertComplete(int index, object value) => Changed?.Invoke(this, EventArgs.Empty);
        protected override void OnRemoveComplete(int index, object value) => Changed?.Invoke(this, EventArgs.Empty);
        protected override void OnClearComplete() => Changed?.Invoke(this, EventArgs.Empty);

        /// <summary>The items as menu entries: each entry raises its item's Click; nested items nest.</summary>
        internal ToolStripItem[] ToMenuItems()
        {
            var list = new System.Collections.Generic.List<ToolStripItem>();
            foreach (BaseItem item in List)
            {
                if (item is ItemContainer c) { list.AddRange(c.SubItems.ToMenuItems()); continue; }
                var mi = new ToolStripMenuItem(item.Text) { Name = item.Name };
                if (item is ButtonItem bi) mi.Image = bi.Image;
                if (item.SubItems.Count > 0) mi.DropDownItems.AddRange(item.SubItems.ToMenuItems());
                else { var it = item; mi.Click += (s, e) => it.RaiseClick(); }
                list.Add(mi);
            }
            return list.ToArray();
        }

        internal ContextMenuStrip ShowMenu(Control owner, Point at)
        {
            var menu = new ContextMenuStrip();
            menu.Items.AddRange(ToMenuItems());
            menu.Closed += (s, e) => menu.BeginInvoke(new Action(menu.Dispose));
            if (owner != null) menu.Show(owner, at); else menu.Show(at);
            return menu;
        }
    }

    public class ButtonItem : BaseItem
    {
        public ButtonItem() { }
        public bool AutoExpandOnClick { get; set; }
        public eButtonStyle ButtonStyle { get; set; }
        public eButtonColor ColorTable { get; set; }
        public Image Image { get; set; }
        public eItemAlignment ItemAlignment { get; set; }
        public int SubItemsExpandWidth { get; set; }

        /// <summary>Pops the sub-items up as a menu at a screen position.</summary>
        public void Popup(Point screenPosition)
        {
            SubItems.ShowMenu(null, screenPosition);
        }
        public void PopupMenu(int x, int y) => Popup(new Point(x, y));

        internal override Control CreateControl()
        {
            var b = new Button { Text = Text, Image = Image, AutoSize = true, Name = Name,
                                 TextImageRelation = ButtonStyle == eButtonStyle.ImageAndText ? TextImageRelation.ImageBeforeText : TextImageRelation.Overlay };
            if (Image != null && ButtonStyle != eButtonStyle.ImageAndText) b.Text = "";
            b.Click += (s, e) =>
            {
                if (SubItems.Count > 0 && (AutoExpandOnClick || string.IsNullOrEmpty(Text))) SubItems.ShowMenu(b, new Point(0, b.Height));
                else RaiseClick();
            };
            return b;
        }
    }

    /// <summary>An item that hosts a ComboBoxEx.</summary>
    public class ComboBoxItem : BaseItem
    {
        public ComboBoxItem()
        {
            ComboBoxEx = new Controls.ComboBoxEx { DropDownStyle = ComboBoxStyle.DropDownList };
            ComboBoxEx.SelectedIndexChanged += (s, e) => SelectedIndexChanged?.Invoke(this, e);
        }
        public Controls.ComboBoxEx ComboBoxEx { get; }
        public event EventHandler SelectedIndexChanged;
        public int ComboWidth { get => ComboBoxEx.Width; set => ComboBoxEx.Width = value; }
        public int DropDownHeight { get => ComboBoxEx.DropDownHeight; set => ComboBoxEx.DropDownHeight = Math.Max(1, value); }
        public int DropDownWidth { get => ComboBoxEx.DropDownWidth; set => ComboBoxEx.DropDownWidth = Math.Max(1, value); }
        public ComboBox.ObjectCollection Items => ComboBoxEx.Items;
        public int SelectedIndex { get => ComboBoxEx.SelectedIndex; set => ComboBoxEx.SelectedIndex = value; }
        public object SelectedItem { get => ComboBoxEx.SelectedItem; set => ComboBoxEx.SelectedItem = value; }

        private bool _fontCombo;
        /// <summary>When set, the combo lists the installed font families by name.</summary>
        public bool FontCombo
        {
            get => _fontCombo;
            set
            {
                _fontCombo = value;
                if (!value) return;
                ComboBoxEx.Items.Clear();
                foreach (FontFamily f in FontFamily.Families) ComboBoxEx.Items.Add(f.Name);
            }
        }

        internal override Control CreateControl() => ComboBoxEx;
    }

    /// <summary>Groups items; its sub-items show in place of it.</summary>
    public class ItemContainer : BaseItem
    {
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public ElementStyle TitleStyle { get; } = new ElementStyle();
        internal override Control CreateControl()
        {
            var p = new FlowLayoutPanel { AutoSize = true, WrapContents = false };
            foreach (BaseItem i in SubItems) p.Controls.Add(i.CreateControl());
            return p;
        }
    }

    /// <summary>A strip that shows its items side by side.</summary>
    public class Bar : Control, ISupportInitialize
    {
        private readonly FlowLayoutPanel _strip = new FlowLayoutPanel { Dock = DockStyle.Fill, WrapContents = false, Margin = Padding.Empty };
        private int _init;
        public Bar()
        {
            Items = new SubItemsCollection();
            Items.Changed += (s, e) => { if (_init == 0) LayoutItems(); };
            Controls.Add(_strip);
        }
        public SubItemsCollection Items { get; }
        public eBarType BarType { get; set; }
        public ColorScheme ColorScheme { get; } = new ColorScheme();
        public bool Stretch { get; set; }
        public eDotNetBarStyle Style { get; set; }
        public bool AntiAlias { get; set; } = true;
        public eDockSide DockSide { get; set; }

        public void BeginInit() => _init++;
        public void EndInit() { if (_init > 0 && --_init == 0) LayoutItems(); }

        protected virtual void LayoutItems()
        {
            _strip.Controls.Clear();
            foreach (BaseItem i in Items) _strip.Controls.Add(i.CreateControl());
        }
    }

    /// <summary>Holds the popup menus of a form: its ButtonItems pop up (Popup/PopupMenu), the bar itself is not shown.</summary>
    public class ContextMenuBar : Bar
    {
        public ContextMenuBar() { Visible = false; }
        protected override void LayoutItems() { }
    }

    /// <summary>A panel that shows its items (combo boxes, buttons) in a row.</summary>
    public class ItemPanel : Control, ISupportInitialize
    {
        private readonly FlowLayoutPanel _flow = new FlowLayoutPanel { Dock = DockStyle.Fill, WrapContents = true, Margin = Padding.Empty };
        private int _init;
        public ItemPanel()
        {
            Items = new SubItemsCollection();
            Items.Changed += (s, e) => { if (_init == 0) LayoutItems(); };
            Controls.Add(_flow);
        }
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public bool ContainerControlProcessDialogKey { get; set; }
        public SubItemsCollection Items { get; }
        public string LicenseKey { get; set; } = "";
        public bool ResizeItemsToFit { get; set; } = true;

        public void BeginInit() => _init++;
        public void EndInit() { if (_init > 0 && --_init == 0) LayoutItems(); }

        private void LayoutItems()
        {
            _flow.Controls.Clear();
            foreach (BaseItem i in Items) _flow.Controls.Add(i.CreateControl());
        }
    }
}
