using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Specifies part of the Node that rectangle belongs to.
   /// </summary>
   [ComVisible (true)]
      public enum eNodeRectanglePart
   {
      /// <summary>
      /// Node content bounds. This is the entire node area without node header bounds.
      /// </summary>
      NodeContentBounds,
      /// <summary>
      /// Expand bounds.
      /// </summary>
      ExpandBounds,
      /// <summary>
      /// Expand bounds that is used to detect expand click. This area is usually larger than visible expand buttons.
      /// </summary>
      ExpandHitTestBounds,
      /// <summary>
      /// Child node bounds. Only valid if expand part is off.
      /// </summary>
      ChildNodeBounds,
      /// <summary>
      /// Node cells bounds.
      /// </summary>
      CellsBounds,
      /// <summary>
      /// Entire node bounds.
      /// </summary>
      NodeBounds,
      /// <summary>
      /// Node bounds of the commands.
      /// </summary>
      CommandBounds,
      /// <summary>
      /// Layout columns bounds.
      /// </summary>
      ColumnsBounds,
   }
}
