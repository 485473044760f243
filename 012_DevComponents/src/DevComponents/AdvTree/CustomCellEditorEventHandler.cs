using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Represents delegate used to to specify a custom cell editor.
   /// </summary>
   /// <param name="sender">Event sender.</param>
   /// <param name="e">Event arguments.</param>
   [ComVisible (true)]
      public delegate void CustomCellEditorEventHandler (object sender, CustomCellEditorEventArgs e);
}
