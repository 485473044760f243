using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Specifies visual style of the AdvTree control.
   /// </summary>
   [ComVisible (true)]
      public enum eVisualStyle
   {
      /// <summary>
      /// Default style
      /// </summary>
      Default
   }
}
