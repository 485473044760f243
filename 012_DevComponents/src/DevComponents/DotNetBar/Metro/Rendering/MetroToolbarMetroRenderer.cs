/*
 * Paints a MetroToolbar with only the background style of the active Metro color table, stretched
 * over its client rectangle.
 */
using System.Drawing;
using System.Drawing.Drawing2D;

namespace DevComponents.DotNetBar.Metro.Rendering
{
    internal class MetroToolbarMetroRenderer : MetroRenderer
    {
        /// <summary>
        /// Renders the UI
        /// </summary>
        /// <param name="renderingInfo">Structure containing all required information needed to successfully renderer the UI.</param>
        public override void Render(MetroRendererInfo renderingInfo)
        {
            MetroToolbar toolbar= (MetroToolbar)renderingInfo.Control;
            Graphics g = renderingInfo.PaintEventArgs.Graphics;
            ColorTables.MetroToolbarColorTable colors = renderingInfo.ColorTable.MetroToolbar;

            Rectangle rect = toolbar.ClientRectangle;

            // When the color table has no background style, nothing is painted.
            if (colors.BackgroundStyle != null)
            {
                ElementStyleDisplayInfo displayInfo = new ElementStyleDisplayInfo(colors.BackgroundStyle, g, rect);
                ElementStyleDisplay.PaintBackground(displayInfo);
            }


        }
    }
}
