using System.Runtime.InteropServices;

namespace DevComponents.DotNetBar
{
   /// <summary>
   /// Represents the method that will handle the Customizer Ribbon Panel being shown before being displayed.
   /// </summary>
   /// <param name="sender">Event sender.</param>
   /// <param name="e">Event arguments.</param>
   [ComVisible (true)]
      public delegate void CustomizeMenuPopupEventHandler (object sender, RibbonCustomizeEventArgs e);
}
