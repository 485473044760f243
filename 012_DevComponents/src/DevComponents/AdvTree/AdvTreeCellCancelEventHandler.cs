using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Represents delegate used to handle cell cancellable events. Event handler attached to this delegate can cancel the default
   /// operation by setting e.Cancel to true.
   /// </summary>
   /// <param name="sender">Event sender.</param>
   /// <param name="e">Event arguments <see cref="TreeCellCancelEventArgs"/>.</param>
   [ComVisible (true)]
      public delegate void AdvTreeCellCancelEventHandler (object sender, TreeCellCancelEventArgs e);
}
