using System.Runtime.InteropServices;

namespace DevComponents.DotNetBar
{
   /// <summary>
   /// Represents data convert event handler.
   /// </summary>
   /// <param name="sender">Sender of the event.</param>
   /// <param name="e">Event data.</param>
   [ComVisible (true)]
      public delegate void DataConvertEventHandler (object sender, DataConvertEventArgs e);
}
