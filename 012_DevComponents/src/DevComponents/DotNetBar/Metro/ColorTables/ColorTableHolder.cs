/*
 * Declares one private static slot holding an Office 2007 button color table.
 */
using System.Windows.Forms;

namespace DevComponents.DotNetBar.Metro.ColorTables
{
    internal partial class ColorTableHolder
    {
        private static DevComponents.DotNetBar.Rendering.Office2007ButtonItemColorTable ButtonColorTable;
    }
}
