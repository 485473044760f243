using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Represents delegate used to handle cell edit events.
   /// </summary>
   /// <param name="sender">Event sender.</param>
   /// <param name="e">Event arguments.</param>
   [ComVisible (true)]
      public delegate void CellEditEventHandler (object sender, CellEditEventArgs e);
}
