using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Represents delegate used to custom render a node expand part.
   /// </summary>
   /// <param name="sender">Event sender.</param>
   /// <param name="e">Event arguments.</param>
   [ComVisible (true)]
      public delegate void NodeExpandPartRendererEventHandler (object sender, NodeExpandPartRendererEventArgs e);
}
