using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Provides renderering support for selection marker that is drawn before cell(s) has been hit-tested, so it can also be used as selection
   /// backround.
   /// </summary>
   /// <param name="sender">Event sender.</param>
   /// <param name="e">Supplies event data.</param>
   [ComVisible (true)]
      public delegate void SelectionRendererEventHandler (object sender, SelectionRendererEventArgs e);
}
