using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Specifies visibility of the expand part.
   /// </summary>
   [ComVisible (true)]
      public enum eNodeExpandVisibility
   {
      /// <summary>
      /// Indicates that visibility of the expand part is resolved automatically depending of the Node properties. For example, if node
      /// has sub-nodes expand part will be automatically visible.
      /// </summary>
      Auto,
      /// <summary>
      /// Indicates that expand part is always visible.
      /// </summary>
      Visible,
      /// <summary>
      /// Indicates that expand part is hidden regardless of the Node properties.
      /// </summary>
      Hidden,
   }
}
