using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Specifies the position of the nodes relative to map or parent.
   /// </summary>
   [ComVisible (true)]
      public enum eMapPosition
   {
      /// <summary>
      /// Nodes are positioned on both sides of the in top to bottom layout. For left to right and right to left layouts
      /// nodes are positioned to the top and below instead.
      /// </summary>
      Default,
      /// <summary>
      /// Node is positioned on the near side of the parent or map.
      /// </summary>
      Near,
      /// <summary>
      /// Node is position on the far side of the parent or map.
      /// </summary>
      Far
   }
}
