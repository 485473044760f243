using System.Runtime.InteropServices;

namespace DevComponents.DotNetBar
{
   /// <summary>
   /// Represents a method that will handle the DataNodeCreated event.
   /// </summary>
   /// <param name="sender">Event sender.</param>
   /// <param name="e">Event arguments.</param>
   [ComVisible (true)]
      public delegate void DataItemVisualEventHandler (object sender, DataItemVisualEventArgs e);
}
