using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Represents delegate that is used to handle virtual Node rendering.
   /// </summary>
   /// <param name="sender">Event sender.</param>
   /// <param name="e">Event arguments <see cref="DevComponents.AdvTree.Display.DragDropMarkerRendererEventArgs"/>.</param>
   [ComVisible (true)]
      public delegate void DragDropMarkerRendererEventHandler (object sender, DevComponents.AdvTree.Display.DragDropMarkerRendererEventArgs e);
}
