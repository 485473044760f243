// Stand-in for DevComponents.DotNetBar.SuperTooltip and SuperTooltipInfo: a tip with header, body
// (its <b>/<br/> markup laid out as lines), footer and image, shown for the controls it is set on
// when the mouse rests on them (or at once with ShowTooltipImmediately / ShowTooltip).
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class SuperTooltipInfo
    {
        public SuperTooltipInfo() { }
        public SuperTooltipInfo(string headerText, string footerText, string bodyText, Image bodyImage, Image footerImage, eTooltipColor color)
        {
            HeaderText = headerText; FooterText = footerText; BodyText = bodyText;
            BodyImage = bodyImage; FooterImage = footerImage; Color = color;
        }
        public string HeaderText { get; set; } = "";
        public string BodyText { get; set; } = "";
        public string FooterText { get; set; } = "";
        public Image BodyImage { get; set; }
        public Image FooterImage { get; set; }
        public eTooltipColor Color { get; set; }
    }

    public class SuperTooltip : Component
    {
        private readonly Dictionary<Control, SuperTooltipInfo> _tips = new Dictionary<Control, SuperTooltipInfo>();
        private Form _window;
        private Timer _hideTimer;

        public SuperTooltip() { }
        public SuperTooltip(IContainer container) : this() { container?.Add(this); }

        public bool CheckTooltipPosition { get; set; } = true;
        public Font DefaultFont { get; set; } = SystemFonts.DefaultFont;
        public SuperTooltipInfo DefaultTooltipSettings { get; set; } = new SuperTooltipInfo();
        public int DelayTooltipHideDuration { get; set; }
        public string LicenseKey { get; set; } = "";
        public Size MinimumTooltipSize { get; set; } = new Size(150, 20);
        public bool PositionBelowControl { get; set; } = true;
        public bool ShowTooltipForFocusedControl { get; set; }
        public bool ShowTooltipImmediately { get; set; }

        public bool IsTooltipVisible => _window != null && _window.Visible;

        public SuperTooltipInfo GetSuperTooltip(Control control) => control != null && _tips.TryGetValue(control, out var i) ? i : null;

        public void SetSuperTooltip(Control control, SuperTooltipInfo info)
        {
            if (control == null) return;
            bool known = _tips.ContainsKey(control);
            if (info == null) { _tips.Remove(control); if (known) Unhook(control); return; }
            _tips[control] = info;
            if (!known)
            {
                control.MouseEnter += OnEnter;
                control.MouseHover += OnHover;
                control.MouseLeave += OnLeave;
                control.GotFocus += OnFocus;
                control.Disposed += OnControlDisposed;
            }
        }

        private void Unhook(Control c)
        {
            c.MouseEnter -= OnEnter; c.MouseHover -= OnHover; c.MouseLeave -= OnLeave;
            c.GotFocus -= OnFocus; c.Disposed -= OnControlDisposed;
        }

        private void OnEnter(object s, EventArgs e) { if (ShowTooltipImmediately) ShowTooltip(s); }
        private void OnHover(object s, EventArgs e) { if (!IsTooltipVisible) ShowTooltip(s); }
        private void OnFocus(object s, EventArgs e) { if (ShowTooltipForFocusedControl) ShowTooltip(s); }
        private void OnLeave(object s, EventArgs e)
        {
            if (DelayTooltipHideDuration <= 0) { HideTooltip(); return; }
            if (_hideTimer == null) { _hideTimer = new Timer(); _hideTimer.Tick += (a, b) => { _hideTimer.Stop(); HideTooltip(); }; }
            _hideTimer.Interval = DelayTooltipHideDuration;
            _hideTimer.Start();
        }
        private void OnControlDisposed(object s, EventArgs e) { var c = (Control)s; _tips.Remove(c); Unhook(c); }

        /// <summary>Shows the tip set on the control now.</summary>
        public void ShowTooltip(object control)
        {
            var c = control as Control;
            var info = GetSuperTooltip(c);
            if (info == null) return;
            _hideTimer?.Stop();
            HideTooltip();
            _window = BuildWindow(info);
            Point at = PositionBelowControl && c.IsHandleCreated
                ? c.PointToScreen(new Point(0, c.Height))
                : new Point(Control.MousePosition.X, Control.MousePosition.Y + 20);
            if (CheckTooltipPosition)
            {
                var screen = Screen.FromPoint(at).WorkingArea;
                at.X = Math.Max(screen.Left, Math.Min(at.X, screen.Right - _window.Width));
                at.Y = Math.Max(screen.Top, Math.Min(at.Y, screen.Bottom - _window.Height));
            }
            _window.Location = at;
            _window.Show();
        }

        public void HideTooltip()
        {
            if (_window == null) return;
            _window.Close();
            _window.Dispose();
            _window = null;
        }

        /// <summary>The body's markup as plain lines: line breaks and paragraphs become new lines, tags go.</summary>
        internal static string PlainText(string markup)
        {
            if (string.IsNullOrEmpty(markup)) return "";
            string s = Regex.Replace(markup, @"<\s*br\s*/?\s*>|</\s*(p|div)\s*>", "\n", RegexOptions.IgnoreCase);
            s = Regex.Replace(s, "<[^>]*>", "");
            return s.Replace("&lt;", "<").Replace("&gt;", ">").Replace("&amp;", "&").TrimEnd('\n');
        }

        private Form BuildWindow(SuperTooltipInfo info)
        {
            var f = new Form
            {
                FormBorderStyle = FormBorderStyle.None, ShowInTaskbar = false, StartPosition = FormStartPosition.Manual,
                TopMost = true, AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, BackColor = BackColorOf(info.Color),
                MinimumSize = MinimumTooltipSize, Padding = new Padding(4), Font = DefaultFont,
            };
            var table = new TableLayoutPanel { AutoSize = true, ColumnCount = 2, Dock = DockStyle.Fill };
            Font bold = new Font(DefaultFont, FontStyle.Bold);
            if (!string.IsNullOrEmpty(info.HeaderText))
            {
                var h = new Label { Text = PlainText(info.HeaderText), Font = bold, AutoSize = true };
                table.Controls.Add(h, 0, 0); table.SetColumnSpan(h, 2);
            }
            if (info.BodyImage != null) table.Controls.Add(new PictureBox { Image = info.BodyImage, SizeMode = PictureBoxSizeMode.AutoSize }, 0, 1);
            table.Controls.Add(new Label { Text = PlainText(info.BodyText), AutoSize = true, Name = "Body" }, 1, 1);
            if (!string.IsNullOrEmpty(info.FooterText))
            {
                var ft = new Label { Text = PlainText(info.FooterText), AutoSize = true };
                table.Controls.Add(ft, 0, 2); table.SetColumnSpan(ft, 2);
            }
            f.Controls.Add(table);
            f.Disposed += (s, e) => bold.Dispose();
            return f;
        }

        private static Color BackColorOf(eTooltipColor c)
        {
            switch (c)
            {
                case eTooltipColor.Lemon: return Color.LemonChiffon;
                case eTooltipColor.SilverWithBackground: return Color.Silver;
                case eTooltipColor.Office2003: return Color.AliceBlue;
                default: return SystemColors.Info;
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                HideTooltip();
                _hideTimer?.Dispose();
                foreach (var c in new List<Control>(_tips.Keys)) Unhook(c);
                _tips.Clear();
            }
            base.Dispose(disposing);
        }
    }
}
