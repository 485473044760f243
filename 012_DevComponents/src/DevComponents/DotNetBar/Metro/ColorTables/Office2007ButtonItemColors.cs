/*
 * Declares part of an internal partial class that holds one static button item color table
 * reference.
 */
using System.Windows.Forms;
using System.Drawing.Drawing2D;
using DevComponents.DotNetBar.Metro;
using DevComponents.DotNetBar;

namespace DevComponents.DotNetBar.Metro.ColorTables
{
    internal partial class Office2007ButtonItemColors
    {
        /// <summary>
        /// Static, so one value is shared across the class; it stays null until assigned.
        /// </summary>
        private static DevComponents.DotNetBar.Rendering.Office2007ButtonItemColorTable s_Default;
    }
}
