using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Specifies the rendering type of the AdvTree control.
   /// </summary>
   [ComVisible (true)]
      public enum eAdvTreeRenderType
   {
      /// <summary>
      /// Background rendering.
      /// </summary>
      Background
   }
}
