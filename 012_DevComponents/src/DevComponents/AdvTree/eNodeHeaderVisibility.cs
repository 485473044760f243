using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Specifies visibility of the node header.
   /// </summary>
   [ComVisible (true)]
      public enum eNodeHeaderVisibility
   {
      /// <summary>
      /// Header is displayed only when there are nodes after expand part or client rectangle can accommodate node and the expand part.
      /// </summary>
      Automatic,
      /// <summary>
      /// Header is always shown.
      /// </summary>
      AlwaysShow,
      /// <summary>
      /// Header is hidden.
      /// </summary>
      AlwaysHide
   }
}
