/*
 * Paints a MetroStatusBar from the active Metro color table, in layers over the client rectangle:
 * background style first, then the top and bottom border lines, then the size grip. Each layer is
 * skipped when its color data is missing.
 */
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar.Metro.Rendering
{
    internal class MetroStatusBarMetroRenderer : MetroRenderer
    {
        /// <summary>
        /// Renders the UI
        /// </summary>
        /// <param name="renderingInfo">Structure containing all required information needed to successfully renderer the UI.</param>
        public override void Render(MetroRendererInfo renderingInfo)
        {
            MetroStatusBar sb = (MetroStatusBar)renderingInfo.Control;
            Graphics g = renderingInfo.PaintEventArgs.Graphics;
            ColorTables.MetroStatusBarColorTable colors = renderingInfo.ColorTable.MetroStatusBar;

            Rectangle rect = sb.ClientRectangle;

            // The background is painted first so that the border lines and the grip are drawn over
            // it.
            if (colors.BackgroundStyle != null)
            {
                ElementStyleDisplayInfo displayInfo = new ElementStyleDisplayInfo(colors.BackgroundStyle, g, rect);
                ElementStyleDisplay.PaintBackground(displayInfo);
            }

            if (colors.TopBorders != null && colors.TopBorders.Length > 0)
            {
                // One 1-pixel line per color, going down from the top edge: with two colors, lines
                // are drawn at rect.Y and rect.Y + 1.
                for (int i = 0; i < colors.TopBorders.Length; i++)
                {
                    using (Pen p = new Pen(colors.TopBorders[i]))
                    {
                        g.DrawLine(p, rect.X, rect.Y + i, rect.Right, rect.Y + i);
                    }
                }
            }

            if (colors.BottomBorders != null && colors.BottomBorders.Length > 0)
            {
                for (int i = 0; i < colors.BottomBorders.Length; i++)
                {
                    using (Pen p = new Pen(colors.BottomBorders[i]))
                    {
                        // Bottom borders go up from the last pixel row: with two colors, lines are
                        // drawn at rect.Bottom - 1 and rect.Bottom - 2.
                        g.DrawLine(p, rect.X, rect.Bottom - i - 1, rect.Right, rect.Bottom - i - 1);
                    }
                }
            }

            if (sb.ResizeHandleVisible)
            {
                Form frm = sb.FindForm();
                // The grip is drawn only while the form is in the Normal state, so it does not
                // appear when the form is maximized or minimized. It is also skipped when the bar
                // has no form.
                if (frm != null && frm.WindowState == FormWindowState.Normal)
                {
                    // The last argument mirrors the grip when the bar uses right-to-left layout.
                    DevComponents.DotNetBar.Rendering.ControlPaint.DrawSizeGrip(g,
                        rect,
                        colors.ResizeMarkerLightColor,
                        colors.ResizeMarkerColor,
                        sb.RightToLeft == System.Windows.Forms.RightToLeft.Yes);
                }
            }

        }
    }
}
