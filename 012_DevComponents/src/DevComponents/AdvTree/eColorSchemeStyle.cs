using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Indicates the style for color scheme.
   /// </summary>
   [ComVisible (true)]
      public enum eColorSchemeStyle
   {
      /// <summary>
      /// Uses Office2003 color style.
      /// </summary>
      Office2003,
      /// <summary>
      /// Uses Visual Studio 2005 color style.
      /// </summary>
      VS2005,
      /// <summary>
      /// Uses Office2007 color style.
      /// </summary>
      Office2007
   }
}
