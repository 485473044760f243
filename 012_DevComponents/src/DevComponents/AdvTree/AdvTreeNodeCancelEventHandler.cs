using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Represents delegate used to handle AdvTree control cancellable node events.
   /// </summary>
   /// <param name="sender">Event sender.</param>
   /// <param name="e">Event arguments.</param>
   [ComVisible (true)]
      public delegate void AdvTreeNodeCancelEventHandler (object sender, AdvTreeNodeCancelEventArgs e);
}
