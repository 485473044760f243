using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Specifies node rendering mode
   /// </summary>
   [ComVisible (true)]
      public enum eNodeRenderMode
   {
      /// <summary>
      /// Default rendering mode is when node is not displayed as a tile and rendering is done internally. 
      /// In this mode NodeRenderCallback event is not raised.
      /// </summary>
      Default,
      /// <summary>
      /// In custom rendering mode node is always displayed as a tile and NodeRenderCallback event is raised that allows you
      /// to render node by yourself
      /// </summary>
      Custom
   }
}
