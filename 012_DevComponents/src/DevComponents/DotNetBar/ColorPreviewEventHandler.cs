using System.Runtime.InteropServices;

namespace DevComponents.DotNetBar
{
   /// <summary>
   /// Represents method that handles color preview changes.
   /// </summary>
   /// <param name="sender">Event sender object.</param>
   /// <param name="e">Event arguments.</param>
   [ComVisible (true)]
      public delegate void ColorPreviewEventHandler (object sender, ColorPreviewEventArgs e);
}
