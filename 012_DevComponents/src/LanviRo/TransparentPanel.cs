/*
 * A panel given the transparent window style, whose background is painted as translucent black
 * over whatever shows through.
 */
using System.Windows.Forms;
using System.Drawing;

namespace LanviRo
{
    // Make a transparent panel (nice)
    public class TransparentPanel : Panel
    {
        protected override CreateParams CreateParams 
        { 
            get 
            {
                CreateParams cp = base.CreateParams;
                cp.ExStyle |= 0x20; //WS_EX_TRANSPARENT;
                return cp;
            } 
        }

        protected override void OnPaintBackground(PaintEventArgs e)
        {
            // An alpha of 200 out of 255 gives roughly 78% opaque black.
            Color col = Color.FromArgb(200, 0, 0, 0);
            // Only the region being repainted is filled.
            e.Graphics.FillRectangle(new SolidBrush(col), e.ClipRectangle);
        }
    }
}
