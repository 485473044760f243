using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Represents delegate used to handle tree background rendering events.
   /// </summary>
   /// <param name="sender">Event sender.</param>
   /// <param name="e">Supplies event data.</param>
   [ComVisible (true)]
      public delegate void AdvTreeRenderEventHandler (object sender, AdvTreeRenderEventArgs e);
}
