using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Specifies the layout of the CellPart sub-parts.
   /// </summary>
   [ComVisible (true)]
      public enum eCellPartLayout
   {
      /// <summary>
      /// Use default layout setting.
      /// </summary>
      Default,
      /// <summary>
      /// Top part contains text and bottom part contains image.
      /// </summary>
      Horizontal,
      /// <summary>
      /// Left part contains text and right part contains image.
      /// </summary>
      Vertical,
   }
}
