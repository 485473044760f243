using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Specifies the display of the Tile View.
   /// </summary>
   [ComVisible (true)]
      public enum eView
   {
      /// <summary>
      /// Displays control as a tree.
      /// </summary>
      Tree,
      /// <summary>
      /// Displays control as a tile view.
      /// </summary>
      Tile,
   }
}
