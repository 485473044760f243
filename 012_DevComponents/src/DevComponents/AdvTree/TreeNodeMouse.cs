using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Represents the method that will handle any node mouse events.
   /// </summary>
   /// <param name="sender">Event source.</param>
   /// <param name="e">Arguments of the mouse event.</param>
   [ComVisible (true)]
      public delegate void TreeNodeMouseEventHandler (object sender, TreeNodeMouseEventArgs e);
}
