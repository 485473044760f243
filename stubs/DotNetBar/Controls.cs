// Stand-in for the DevComponents.DotNetBar controls the suite places on its forms: ButtonX,
// LabelX, PanelEx, Office2007Form, ExpandableSplitter, and in DotNetBar.Controls CheckBoxX,
// TextBoxX, ComboBoxEx, GroupPanel, ProgressBarX, MaskedTextBoxAdv, Line; and
// DotNetBar.ColorPickers.ColorCombControl. Each is its WinForms counterpart with the extra
// settings the callers give it kept as plain properties.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class ButtonX : Button
    {
        private bool _checked;
        public bool AntiAlias { get; set; } = true;
        public bool AutoCheckOnClick { get; set; }
        public bool AutoExpandOnClick { get; set; }
        public eButtonColor ColorTable { get; set; }
        public eHotTrackingStyle HotTrackingStyle { get; set; }
        public Size ImageFixedSize { get; set; } = Size.Empty;
        public bool ShowSubItems { get; set; } = true;
        public eDotNetBarStyle Style { get; set; }
        public SubItemsCollection SubItems { get; }
        public ButtonX() { SubItems = new SubItemsCollection(); }

        public bool Checked
        {
            get => _checked;
            set { if (_checked != value) { _checked = value; FlatStyle = value ? FlatStyle.Flat : FlatStyle.Standard; Invalidate(); } }
        }

        private eImagePosition _imagePosition;
        public eImagePosition ImagePosition
        {
            get => _imagePosition;
            set
            {
                _imagePosition = value;
                switch (value)
                {
                    case eImagePosition.Top: ImageAlign = ContentAlignment.TopCenter; TextAlign = ContentAlignment.BottomCenter; TextImageRelation = TextImageRelation.ImageAboveText; break;
                    case eImagePosition.Bottom: ImageAlign = ContentAlignment.BottomCenter; TextAlign = ContentAlignment.TopCenter; TextImageRelation = TextImageRelation.TextAboveImage; break;
                    case eImagePosition.Right: TextImageRelation = TextImageRelation.TextBeforeImage; break;
                    default: TextImageRelation = TextImageRelation.ImageBeforeText; break;
                }
            }
        }

        private eButtonTextAlignment _textAlignment;
        public eButtonTextAlignment TextAlignment
        {
            get => _textAlignment;
            set
            {
                _textAlignment = value;
                TextAlign = value == eButtonTextAlignment.Left ? ContentAlignment.MiddleLeft
                          : value == eButtonTextAlignment.Right ? ContentAlignment.MiddleRight : ContentAlignment.MiddleCenter;
            }
        }

        private ToolTip _tip;
        private string _tooltip = "";
        public string Tooltip
        {
            get => _tooltip;
            set { _tooltip = value ?? ""; if (_tip == null) _tip = new ToolTip(); _tip.SetToolTip(this, _tooltip); }
        }

        protected override void OnClick(EventArgs e)
        {
            if (AutoCheckOnClick) Checked = !Checked;
            base.OnClick(e);
            if (AutoExpandOnClick && ShowSubItems && SubItems.Count > 0)
                SubItems.ShowMenu(this, new Point(0, Height));
        }

        /// <summary>
        /// Mono's Button leaves its text out when the button is under the font height plus 9
        /// pixels (a 20-pixel list row); the text is drawn here then, as the button aligns it.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (Height >= Font.Height + 9 || Text.Length == 0 || Image != null || Type.GetType("Mono.Runtime") == null) return;
            var flags = TextFormatFlags.VerticalCenter | TextFormatFlags.SingleLine | TextFormatFlags.EndEllipsis
                | (((int)TextAlign & 0x111) != 0 ? TextFormatFlags.Left : ((int)TextAlign & 0x444) != 0 ? TextFormatFlags.Right : TextFormatFlags.HorizontalCenter);
            TextRenderer.DrawText(e.Graphics, Text, Font, Rectangle.Inflate(ClientRectangle, -3, 0), Enabled ? ForeColor : SystemColors.GrayText, flags);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) _tip?.Dispose();
            base.Dispose(disposing);
        }
    }

    public class LabelX : Label
    {
        protected override void OnPaintBackground(PaintEventArgs e)
        {
            if (BackgroundStyle.BackColor.IsEmpty) { base.OnPaintBackground(e); return; }
            using (var b = new SolidBrush(BackgroundStyle.BackColor)) e.Graphics.FillRectangle(b, ClientRectangle);
        }

        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public int PaddingBottom { get => Padding.Bottom; set => Padding = new Padding(Padding.Left, Padding.Top, Padding.Right, value); }
        public int PaddingLeft { get => Padding.Left; set => Padding = new Padding(value, Padding.Top, Padding.Right, Padding.Bottom); }
        public int PaddingRight { get => Padding.Right; set => Padding = new Padding(Padding.Left, Padding.Top, value, Padding.Bottom); }
        public int PaddingTop { get => Padding.Top; set => Padding = new Padding(Padding.Left, value, Padding.Right, Padding.Bottom); }
        public bool WordWrap { get; set; }

        private StringAlignment _h = StringAlignment.Near, _v = StringAlignment.Center;
        public StringAlignment TextAlignment { get => _h; set { _h = value; Align(); } }
        public StringAlignment TextLineAlignment { get => _v; set { _v = value; Align(); } }

        public LabelX() { TextAlign = ContentAlignment.MiddleLeft; }

        private void Align()
        {
            int col = (int)_h, row = (int)_v;          // Near, Center, Far
            ContentAlignment[,] map =
            {
                { ContentAlignment.TopLeft, ContentAlignment.TopCenter, ContentAlignment.TopRight },
                { ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter, ContentAlignment.MiddleRight },
                { ContentAlignment.BottomLeft, ContentAlignment.BottomCenter, ContentAlignment.BottomRight },
            };
            TextAlign = map[row, col];
        }
    }

    public class PanelEx : Panel
    {
        public Color CanvasColor { get; set; } = SystemColors.Control;
        public eDotNetBarStyle ColorSchemeStyle { get; set; }
        public Color DisabledBackColor { get; set; } = Color.Empty;
        public ItemStyle Style { get; } = new ItemStyle();

        /// <summary>
        /// A child whose window was made before the panel's (the exam window's question view makes
        /// its own in its constructor) stays, under Mono, in Mono's hidden parking window, unseen:
        /// it is moved into the panel's window once that exists, as Windows does.
        /// </summary>
        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            if (MonoSetParent == null) return;
            foreach (Control c in Controls)
                if (c.IsHandleCreated) MonoSetParent.Invoke(null, new object[] { c.Handle, Handle });
        }

        /// <summary>Mono's XplatUI.SetParent(window, parent); null off Mono.</summary>
        private static readonly System.Reflection.MethodInfo MonoSetParent = typeof(Control).Assembly.GetType("System.Windows.Forms.XplatUI")?.GetMethod("SetParent",
            System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static, null, new[] { typeof(IntPtr), typeof(IntPtr) }, null);

        protected override void OnPaintBackground(PaintEventArgs e)
        {
            Color back = Style.BackColor1.Color;
            if (!Enabled && !DisabledBackColor.IsEmpty) back = DisabledBackColor;
            if (back.IsEmpty || BackgroundImage != null) { base.OnPaintBackground(e); return; }
            using (var b = new SolidBrush(back)) e.Graphics.FillRectangle(b, ClientRectangle);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (Style.Border == eBorderType.SingleLine)
            {
                Color c = Style.BorderColor.Color.IsEmpty ? SystemColors.ControlDark : Style.BorderColor.Color;
                using (var p = new Pen(c))
                {
                    var r = ClientRectangle; r.Width--; r.Height--;
                    if ((Style.BorderSide & eBorderSide.Left) != 0) e.Graphics.DrawLine(p, r.Left, r.Top, r.Left, r.Bottom);
                    if ((Style.BorderSide & eBorderSide.Right) != 0) e.Graphics.DrawLine(p, r.Right, r.Top, r.Right, r.Bottom);
                    if ((Style.BorderSide & eBorderSide.Top) != 0) e.Graphics.DrawLine(p, r.Left, r.Top, r.Right, r.Top);
                    if ((Style.BorderSide & eBorderSide.Bottom) != 0) e.Graphics.DrawLine(p, r.Left, r.Bottom, r.Right, r.Bottom);
                }
            }
            if (!string.IsNullOrEmpty(Text))
            {
                Color fore = Style.ForeColor.Color.IsEmpty ? ForeColor : Style.ForeColor.Color;
                var fmt = new StringFormat { Alignment = Style.Alignment, LineAlignment = StringAlignment.Center };
                using (var b = new SolidBrush(fore)) e.Graphics.DrawString(Text, Font, b, ClientRectangle, fmt);
            }
        }
    }

    public class Office2007Form : Form
    {
        public bool EnableGlass { get; set; } = true;

        /// <summary>
        /// Mono scales only the location of a user control (any ContainerControl) when the form
        /// auto-scales; .NET scales its size too, so the size is scaled here under Mono.
        /// </summary>
        protected override void ScaleControl(SizeF factor, BoundsSpecified specified)
        {
            base.ScaleControl(factor, specified);
            if ((specified & BoundsSpecified.Size) != 0 && Type.GetType("Mono.Runtime") != null) ScaleUserControls(Controls, factor);
        }

        private static void ScaleUserControls(Control.ControlCollection controls, SizeF factor)
        {
            foreach (Control c in controls)
                if (c is ContainerControl) c.Size = new Size((int)Math.Round(c.Width * factor.Width), (int)Math.Round(c.Height * factor.Height));
                else ScaleUserControls(c.Controls, factor);
        }
    }

    /// <summary>A splitter that hides (collapses) or shows (expands) the control it is bound to.</summary>
    public class ExpandableSplitter : Splitter
    {
        private bool _expanded = true;
        public int AnimationTime { get; set; }
        public Control ExpandableControl { get; set; }
        public eSplitterStyle Style { get; set; }
        public Color BackColor2 { get; set; } = Color.Empty;
        public eColorSchemePart BackColor2SchemePart { get; set; }
        public eColorSchemePart BackColorSchemePart { get; set; }
        public Color ExpandFillColor { get; set; } = Color.Empty;
        public eColorSchemePart ExpandFillColorSchemePart { get; set; }
        public Color ExpandLineColor { get; set; } = Color.Empty;
        public eColorSchemePart ExpandLineColorSchemePart { get; set; }
        public Color GripDarkColor { get; set; } = Color.Empty;
        public eColorSchemePart GripDarkColorSchemePart { get; set; }
        public Color GripLightColor { get; set; } = Color.Empty;
        public eColorSchemePart GripLightColorSchemePart { get; set; }
        public Color HotBackColor { get; set; } = Color.Empty;
        public Color HotBackColor2 { get; set; } = Color.Empty;
        public eColorSchemePart HotBackColor2SchemePart { get; set; }
        public eColorSchemePart HotBackColorSchemePart { get; set; }
        public Color HotExpandFillColor { get; set; } = Color.Empty;
        public eColorSchemePart HotExpandFillColorSchemePart { get; set; }
        public Color HotExpandLineColor { get; set; } = Color.Empty;
        public eColorSchemePart HotExpandLineColorSchemePart { get; set; }
        public Color HotGripDarkColor { get; set; } = Color.Empty;
        public eColorSchemePart HotGripDarkColorSchemePart { get; set; }
        public Color HotGripLightColor { get; set; } = Color.Empty;
        public eColorSchemePart HotGripLightColorSchemePart { get; set; }

        public bool Expanded
        {
            get => _expanded;
            set
            {
                if (_expanded == value) return;
                _expanded = value;
                if (ExpandableControl != null) ExpandableControl.Visible = value;
            }
        }

        /// <summary>A click on the grip (the middle 50 pixels of the splitter) toggles Expanded.</summary>
        protected override void OnMouseClick(MouseEventArgs e)
        {
            base.OnMouseClick(e);
            bool vertical = Dock == DockStyle.Left || Dock == DockStyle.Right;
            int along = vertical ? e.Y : e.X, length = vertical ? Height : Width;
            if (Math.Abs(along - length / 2) <= 25) Expanded = !Expanded;
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            bool vertical = Dock == DockStyle.Left || Dock == DockStyle.Right;
            var grip = vertical ? new Rectangle(0, Height / 2 - 25, Width, 50) : new Rectangle(Width / 2 - 25, 0, 50, Height);
            using (var b = new SolidBrush(ExpandFillColor.IsEmpty ? SystemColors.ControlDark : ExpandFillColor)) e.Graphics.FillRectangle(b, grip);
        }
    }
}

namespace DevComponents.DotNetBar.Controls
{
    public class CheckBoxX : CheckBox
    {
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public eCheckBoxPosition CheckBoxPosition
        {
            get => CheckAlign == ContentAlignment.MiddleRight ? eCheckBoxPosition.Right : eCheckBoxPosition.Left;
            set => CheckAlign = value == eCheckBoxPosition.Right ? ContentAlignment.MiddleRight : ContentAlignment.MiddleLeft;
        }
        public eCheckBoxStyle CheckBoxStyle { get; set; }
        public object CheckValue { get; set; }
        public bool FocusCuesEnabled { get; set; } = true;
        public eDotNetBarStyle Style { get; set; }
        public Color TextColor { get => ForeColor; set => ForeColor = value; }

        protected override void OnClick(EventArgs e)
        {
            // A radio-button style box stays checked when clicked again; the group switches by
            // checking another one.
            if (CheckBoxStyle == eCheckBoxStyle.RadioButton && Checked) { base.OnClick(EventArgs.Empty); return; }
            base.OnClick(e);
        }

        protected override void OnCheckedChanged(EventArgs e)
        {
            if (Checked && CheckBoxStyle == eCheckBoxStyle.RadioButton && Parent != null)
                foreach (Control c in Parent.Controls)
                    if (c != this && c is CheckBoxX x && x.CheckBoxStyle == eCheckBoxStyle.RadioButton && x.Checked)
                        x.Checked = false;
            base.OnCheckedChanged(e);
        }
    }

    public class TextBoxX : TextBox
    {
        private Button _custom;
        public TextBoxX() { ButtonCustom.VisibleChanged += (s, e) => ShowCustomButton(ButtonCustom.Visible); }
        public ElementStyle Border { get; } = new ElementStyle();
        /// <summary>When made visible, a small button inside the right edge of the box raises ButtonCustomClick.</summary>
        public InputButtonSettings ButtonCustom { get; } = new InputButtonSettings();
        public event EventHandler ButtonCustomClick;

        private void ShowCustomButton(bool show)
        {
            if (show && _custom == null)
            {
                _custom = new Button { Text = "\u2026", Width = 18, Dock = DockStyle.Right, Cursor = Cursors.Default, TabStop = false, FlatStyle = FlatStyle.Flat };
                _custom.FlatAppearance.BorderSize = 0;
                _custom.Click += (s, e) => PerformButtonCustomClick();
                Controls.Add(_custom);
            }
            if (_custom != null) _custom.Visible = show;
        }
        private Watermark _mark;
        private Watermark Mark => _mark ?? (_mark = new Watermark(this));
        public eWatermarkBehavior WatermarkBehavior { get => Mark.Behavior; set => Mark.Behavior = value; }
        public Color WatermarkColor { get => Mark.Color; set => Mark.Color = value; }
        public bool WatermarkEnabled { get => Mark.Enabled; set => Mark.Enabled = value; }
        public string WatermarkText { get => Mark.Text; set => Mark.Text = value; }

        /// <summary>Raises ButtonCustomClick, as a click on the custom button does.</summary>
        public void PerformButtonCustomClick() => ButtonCustomClick?.Invoke(this, EventArgs.Empty);
    }

    public class ComboBoxEx : ComboBox
    {
        public eDotNetBarStyle Style { get; set; }

        /// <summary>Owner-drawn, it draws each item's text (a ComboItem's Text) in the selection colours; a DrawItem handler draws over it.</summary>
        protected override void OnDrawItem(DrawItemEventArgs e)
        {
            e.DrawBackground();
            if (e.Index >= 0) TextRenderer.DrawText(e.Graphics, GetItemText(Items[e.Index]), e.Font, e.Bounds, e.ForeColor, TextFormatFlags.Left | TextFormatFlags.VerticalCenter | TextFormatFlags.SingleLine | TextFormatFlags.NoPrefix);
            base.OnDrawItem(e);
        }
    }

    public class GroupPanel : Panel
    {
        public Color CanvasColor { get; set; } = SystemColors.Control;
        public eDotNetBarStyle ColorSchemeStyle { get; set; }
        public bool DrawTitleBox { get; set; } = true;
        public ElementStyle Style { get; } = new ElementStyle();
        public ElementStyle StyleMouseDown { get; } = new ElementStyle();
        public ElementStyle StyleMouseOver { get; } = new ElementStyle();

        /// <summary>Draws the title (Text) along the top edge, in a box when DrawTitleBox is set.</summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (string.IsNullOrEmpty(Text)) return;
            var title = new Rectangle(0, 0, Width - 1, Font.Height + 4);
            if (DrawTitleBox) e.Graphics.DrawRectangle(SystemPens.ControlDark, title);
            Color fore = Style.TextColor.IsEmpty ? ForeColor : Style.TextColor;
            TextRenderer.DrawText(e.Graphics, Text, Font, Rectangle.Inflate(title, -3, 0), fore, TextFormatFlags.Left | TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
        }
    }

    public class ProgressBarX : ProgressBar
    {
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public bool TextVisible { get; set; }
    }

    public class MaskedTextBoxAdv : MaskedTextBox
    {
        private Button _clear;
        public MaskedTextBoxAdv() { ButtonClear.VisibleChanged += (s, e) => ShowClearButton(ButtonClear.Visible); }
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        /// <summary>When made visible, a small button inside the right edge of the box clears the text.</summary>
        public InputButtonSettings ButtonClear { get; } = new InputButtonSettings();

        private void ShowClearButton(bool show)
        {
            if (show && _clear == null)
            {
                _clear = new Button { Text = "\u00D7", Width = 18, Dock = DockStyle.Right, Cursor = Cursors.Default, TabStop = false, FlatStyle = FlatStyle.Flat };
                _clear.FlatAppearance.BorderSize = 0;
                _clear.Click += (s, e) => Clear();
                Controls.Add(_clear);
            }
            if (_clear != null) _clear.Visible = show;
        }
        public eDotNetBarStyle Style { get; set; }
        private Watermark _mark;
        private Watermark Mark => _mark ?? (_mark = new Watermark(this));
        public bool WatermarkEnabled { get => Mark.Enabled; set => Mark.Enabled = value; }
        public string WatermarkText { get => Mark.Text; set => Mark.Text = value; }
    }

    /// <summary>
    /// The grey hint shown in an empty text box: a label over the box, hidden once the box has
    /// text (and, unless the behaviour is HideNonEmpty, while it has the focus).
    /// </summary>
    internal sealed class Watermark
    {
        private readonly TextBoxBase _box;
        private Label _label;
        private string _text = "";
        private bool _enabled = true;
        private Color _color = SystemColors.GrayText;
        public eWatermarkBehavior Behavior { get; set; }

        public Watermark(TextBoxBase box)
        {
            _box = box;
            box.TextChanged += (s, e) => Update();
            box.GotFocus += (s, e) => Update();
            box.LostFocus += (s, e) => Update();
        }

        public string Text { get => _text; set { _text = value ?? ""; Update(); } }
        public bool Enabled { get => _enabled; set { _enabled = value; Update(); } }
        public Color Color { get => _color; set { _color = value; if (_label != null) _label.ForeColor = value; } }

        private void Update()
        {
            bool show = _enabled && _text.Length > 0 && _box.TextLength == 0
                        && (Behavior == eWatermarkBehavior.HideNonEmpty || !_box.Focused);
            if (show && _label == null)
            {
                _label = new Label { Dock = DockStyle.Fill, AutoSize = false, BackColor = Color.Transparent, Cursor = Cursors.IBeam };
                _label.Click += (s, e) => _box.Focus();
                _box.Controls.Add(_label);
            }
            if (_label == null) return;
            _label.Text = _text;
            _label.ForeColor = _color;
            _label.Font = _box.Font;
            _label.Visible = show;
        }
    }

    /// <summary>A plain line drawn across the control.</summary>
    public class Line : Control
    {
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            using (var p = new Pen(ForeColor))
            {
                if (Width >= Height) e.Graphics.DrawLine(p, 0, Height / 2, Width, Height / 2);
                else e.Graphics.DrawLine(p, Width / 2, 0, Width / 2, Height);
            }
        }
    }
}

namespace DevComponents.DotNetBar.ColorPickers
{
    /// <summary>Picks a colour from a grid of swatches (hues by shade, then greys); a click selects the swatch under the mouse.</summary>
    public class ColorCombControl : Control
    {
        private const int Columns = 12, Rows = 6;
        private Color _selected = Color.Empty;
        public event EventHandler SelectedColorChanged;

        public ColorCombControl() { SetStyle(ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.AllPaintingInWmPaint, true); }

        public Color SelectedColor
        {
            get => _selected;
            set { if (_selected != value) { _selected = value; Invalidate(); SelectedColorChanged?.Invoke(this, EventArgs.Empty); } }
        }

        /// <summary>The swatch colour at a cell: rows 0-4 are 12 hues from light to dark, row 5 greys from white to black.</summary>
        private static Color Swatch(int col, int row)
        {
            if (row == Rows - 1) { int v = 255 - col * 255 / (Columns - 1); return Color.FromArgb(v, v, v); }
            double h = col * 360.0 / Columns, l = 0.8 - row * 0.15, sat = 1.0;
            double c = (1 - Math.Abs(2 * l - 1)) * sat, x = c * (1 - Math.Abs(h / 60 % 2 - 1)), m = l - c / 2;
            double r = 0, g = 0, b = 0;
            if (h < 60) { r = c; g = x; } else if (h < 120) { r = x; g = c; } else if (h < 180) { g = c; b = x; }
            else if (h < 240) { g = x; b = c; } else if (h < 300) { r = x; b = c; } else { r = c; b = x; }
            return Color.FromArgb((int)((r + m) * 255), (int)((g + m) * 255), (int)((b + m) * 255));
        }

        private Rectangle Cell(int col, int row)
        {
            int w = Math.Max(1, Width / Columns), h = Math.Max(1, Height / Rows);
            return new Rectangle(col * w, row * h, w, h);
        }

        protected override void OnMouseClick(MouseEventArgs e)
        {
            base.OnMouseClick(e);
            int w = Math.Max(1, Width / Columns), h = Math.Max(1, Height / Rows);
            int col = e.X / w, row = e.Y / h;
            if (col >= 0 && col < Columns && row >= 0 && row < Rows) SelectedColor = Swatch(col, row);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            for (int row = 0; row < Rows; row++)
                for (int col = 0; col < Columns; col++)
                {
                    var r = Cell(col, row);
                    Color c = Swatch(col, row);
                    using (var b = new SolidBrush(c)) e.Graphics.FillRectangle(b, r);
                    if (c.ToArgb() == _selected.ToArgb()) e.Graphics.DrawRectangle(Pens.Black, r.X, r.Y, r.Width - 1, r.Height - 1);
                }
        }
    }
}
