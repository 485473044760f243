using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Provides rendering support for node cells.
   /// </summary>
   /// <param name="sender">Event sender.</param>
   /// <param name="e">Supplies event data.</param>
   [ComVisible (true)]
      public delegate void NodeCellRendererEventHandler (object sender, DevComponents.AdvTree.Display.NodeCellRendererEventArgs e);
}
