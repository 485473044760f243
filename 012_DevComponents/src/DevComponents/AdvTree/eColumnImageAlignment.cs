using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Specifies the alignment of column image.
   /// </summary>
   [ComVisible (true)]
      public enum eColumnImageAlignment
   {
      /// <summary>
      /// Aligns column image to the left of the text.
      /// </summary>
      Left,

      /// <summary>
      /// Aligns column image to the right of the text.
      /// </summary>
      Right
   }
}
