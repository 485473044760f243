using System;
using System.Drawing;
using System.Windows.Forms;

namespace examlib.UserControls
{
    /// <summary>
    /// A time bar: the part Value / MaxValue is filled in ForeColor over BackColor, with Text
    /// drawn centred in TextColor. With bDisplayWarningColors set, the bar turns ForeWarnColor
    /// for the last fifth of its range, when time is nearly up.
    /// </summary>
    public class Progress : UserControl
    {
        private int _maxValue = 100;
        private int _value = 0;
        private Color _textColor = SystemColors.ControlText;
        private Color _foreWarnColor = Color.Red;

        public Progress()
        {
            this.DoubleBuffered = true;
            this.SetStyle(ControlStyles.ResizeRedraw, true);
        }

        public int MaxValue
        {
            get { return _maxValue; }
            set { _maxValue = Math.Max(1, value); Invalidate(); }
        }

        public int Value
        {
            get { return _value; }
            set { _value = Math.Max(0, Math.Min(value, _maxValue)); Invalidate(); }
        }

        public Color TextColor
        {
            get { return _textColor; }
            set { _textColor = value; Invalidate(); }
        }

        public Color ForeWarnColor
        {
            get { return _foreWarnColor; }
            set { _foreWarnColor = value; Invalidate(); }
        }

        public bool bDisplayWarningColors { get; set; }

        public override string Text
        {
            get { return base.Text; }
            set { base.Text = value; Invalidate(); }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            Rectangle r = this.ClientRectangle;
            using (Brush back = new SolidBrush(this.BackColor))
                e.Graphics.FillRectangle(back, r);

            int filled = (int)((long)r.Width * _value / _maxValue);
            bool warn = bDisplayWarningColors && _value * 5 >= _maxValue * 4;
            using (Brush fore = new SolidBrush(warn ? _foreWarnColor : this.ForeColor))
                e.Graphics.FillRectangle(fore, 0, 0, filled, r.Height);

            using (Pen border = new Pen(SystemColors.ControlDark))
                e.Graphics.DrawRectangle(border, 0, 0, r.Width - 1, r.Height - 1);

            if (!string.IsNullOrEmpty(this.Text))
                TextRenderer.DrawText(e.Graphics, this.Text, this.Font, r, _textColor,
                    TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter | TextFormatFlags.SingleLine);
        }
    }
}
