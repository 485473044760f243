using System.Runtime.InteropServices;

namespace DevComponents.DotNetBar
{
   /// <summary>
   /// Represents the method that will handle the BeforeExpandedChanged and ExpandedChanged events.
   /// </summary>
   /// <param name="sender">Event source.</param>
   /// <param name="e">Arguments of the event.</param>
   [ComVisible (true)]
      public delegate void ExpandChangeEventHandler (object sender, ExpandedChangeEventArgs e);
}
