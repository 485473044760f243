using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Represents the method that will handle cell sorting.
   /// </summary>
   /// <param name="sender">Event source.</param>
   /// <param name="e">Event arguments.</param>
   [ComVisible (true)]
      public delegate void SortCellsEventHandler (object sender, SortEventArgs e);
}
