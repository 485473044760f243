using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Specifies the visual style for selected nodes.
   /// </summary>
   [ComVisible (true)]
      public enum eSelectionStyle
   {
      /// <summary>
      /// Selects entire node.
      /// </summary>
      FullRowSelect,
      /// <summary>
      /// Highlights selected cells only.
      /// </summary>
      HighlightCells,
      /// <summary>
      /// Highlights selected node marker only.
      /// </summary>
      NodeMarker,
   }
}
