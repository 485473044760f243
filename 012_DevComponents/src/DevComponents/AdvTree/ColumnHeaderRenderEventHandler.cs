using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Provides renderering support for ColumnHeader objects.
   /// </summary>
   /// <param name="sender">Event sender.</param>
   /// <param name="e">Supplies event data.</param>
   [ComVisible (true)]
      public delegate void ColumnHeaderRendererEventHandler (object sender, DevComponents.AdvTree.Display.ColumnHeaderRendererEventArgs e);
}
