using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Provides data for the AdvTree drag and drop related events.
   /// </summary>
   [ComVisible (true)]
      public delegate void TreeDragDropEventHandler (object sender, TreeDragDropEventArgs e);
}
