using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Represents delegate used to the handle command buttons.
   /// </summary>
   /// <param name="sender">Event sender.</param>
   /// <param name="e">Event arguments.</param>
   [ComVisible (true)]
      public delegate void CommandButtonEventHandler (object sender, CommandButtonEventArgs e);
}
