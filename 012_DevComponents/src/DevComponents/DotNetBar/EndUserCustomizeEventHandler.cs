using System.Runtime.InteropServices;

namespace DevComponents.DotNetBar
{
   /// <summary>
   /// Represents the method that will handle end-user customization events.
   /// </summary>
   /// <param name="sender">Event sender.</param>
   /// <param name="e">Event arguments.</param>
   [ComVisible (true)]
      public delegate void EndUserCustomizeEventHandler (object sender, EndUserCustomizeEventArgs e);
}
