using System.Runtime.InteropServices;

namespace DevComponents.DotNetBar
{
   /// <summary>
   /// Represents the method that will handle the SelectionChanged event
   /// </summary>
   /// <param name="sender">Event sender.</param>
   /// <param name="e">Event arguments.</param>
   [ComVisible (true)]
      public delegate void CrumBarSelectionEventHandler (object sender, CrumbBarSelectionEventArgs e);
}
