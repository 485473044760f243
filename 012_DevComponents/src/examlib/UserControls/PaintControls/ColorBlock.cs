using System;
using System.Drawing;
using System.Windows.Forms;

namespace examlib.UserControls.PaintControls
{
    /// <summary>
    /// A swatch: fills itself with its colour inside a thin border and shows the colour's name
    /// as its tooltip. Clicks and mouse events go to the owner, which reads color back.
    /// </summary>
    public class ColorBlock : UserControl
    {
        private Color _color = Color.Black;
        private ToolTip _tip;

        public ColorBlock()
        {
            this.DoubleBuffered = true;
            this.SetStyle(ControlStyles.ResizeRedraw, true);
        }

        public ColorBlock(Color col, string name)
            : this()
        {
            _color = col;
            this.Name = name;
            _tip = new ToolTip();
            _tip.SetToolTip(this, name);
        }

        public Color color
        {
            get { return _color; }
            set { _color = value; Invalidate(); }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            Rectangle r = new Rectangle(0, 0, Width - 1, Height - 1);
            using (Brush b = new SolidBrush(_color))
                e.Graphics.FillRectangle(b, r);
            e.Graphics.DrawRectangle(Pens.DimGray, r);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && _tip != null)
                _tip.Dispose();
            base.Dispose(disposing);
        }
    }
}
