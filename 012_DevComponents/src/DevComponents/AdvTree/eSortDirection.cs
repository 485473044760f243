using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Specifies the direction of column sorting.
   /// </summary>
   [ComVisible (true)]
      public enum eSortDirection
   {
      /// <summary>
      /// Specifies that column is not sorted.
      /// </summary>
      None,

      /// <summary>
      /// Specifies ascending sort order.
      /// </summary>
      Ascending,

      /// <summary>
      /// Specifies descending sort order.
      /// </summary>
      Descending
   }
}
