using System.Runtime.InteropServices;

namespace DevComponents.DotNetBar
{
   /// <summary>
   /// Represents event handler for the BarStateChanged event.
   /// </summary>
   /// <param name="sender">Event source.</param>
   /// <param name="e">Event arguments.</param>
   [ComVisible (true)]
      public delegate void BarStateChangedEventHandler (object sender, BarStateChangedEventArgs e);
}
