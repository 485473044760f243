using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Handler for ColumnMoved event.
   /// </summary>
   /// <param name="sender">Event sender.</param>
   /// <param name="ea">Event arguments.</param>
   [ComVisible (true)]
      public delegate void ColumnMovedHandler (object sender, ColumnMovedEventArgs ea);
}
