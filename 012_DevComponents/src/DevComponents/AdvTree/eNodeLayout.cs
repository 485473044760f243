using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Specifies the tile node layout.
   /// </summary>
   [ComVisible (true)]
      public enum eNodeLayout
   {
      /// <summary>
      /// Displays node tiles in map layout.
      /// </summary>
      Map,
      /// <summary>
      /// Displays node tiles in diagram layout.
      /// </summary>
      Diagram
   }
}
