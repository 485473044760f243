using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Specifies horizontal alignment of the element.
   /// </summary>
   [ComVisible (true)]
      public enum eHorizontalAlign
   {
      /// <summary>
      /// Elements is aligned to the left.
      /// </summary>
      Left,
      /// <summary>
      /// Element is centered.
      /// </summary>
      Center,
      /// <summary>
      /// Element is aligned to the right.
      /// </summary>
      Right,
   }
}
