using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Specifies the orientation of nodes when using Diagram layout.
   /// </summary>
   [ComVisible (true)]
      public enum eDiagramFlow
   {
      /// <summary>
      /// Layouts nodes from left to right.
      /// </summary>
      LeftToRight,
      /// <summary>
      /// Layouts nodes from right to left.
      /// </summary>
      RightToLeft,
      /// <summary>
      /// Layouts nodes from top to bottom.
      /// </summary>
      TopToBottom,
      /// <summary>
      /// Layouts nodes from bottom to top.
      /// </summary>
      BottomToTop
   }
}
