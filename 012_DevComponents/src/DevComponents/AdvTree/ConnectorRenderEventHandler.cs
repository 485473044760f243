using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Provides renderering support for connector objects.
   /// </summary>
   /// <param name="sender">Event sender.</param>
   /// <param name="e">Supplies event data.</param>
   [ComVisible (true)]
      public delegate void ConnectorRendererEventHandler (object sender, DevComponents.AdvTree.Display.ConnectorRendererEventArgs e);
}
