using System.Runtime.InteropServices;

namespace DevComponents.DotNetBar
{
   /// <summary>
   /// Represents method that will handle the ActiveDockContainerChanged event.
   /// </summary>
   /// <param name="sender">Event source.</param>
   /// <param name="e">Arguments of the event.</param>
   [ComVisible (true)]
      public delegate void ActiveDockContainerChangedEventHandler (object sender, ActiveDockContainerChangedEventArgs e);
}
