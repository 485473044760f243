/*
 * Declares one static button color table field for this partial class.
 */
using DevComponents.DotNetBar.Rendering;

namespace DevComponents.DotNetBar.Metro.ColorTables
{
    internal static partial class dc
    {
        /// <summary>
        /// Static, so a single shared value; defaults to null until assigned.
        /// </summary>
        private static Office2007ButtonItemColorTable buttonColorTable;
    }
}
