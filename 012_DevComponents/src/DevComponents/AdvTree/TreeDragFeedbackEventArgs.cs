using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Represents delegate used to handle notification for drag and drop operation feedback notification.
   /// </summary>
   /// <param name="sender">Event sender.</param>
   /// <param name="e">Event arguments.</param>
   [ComVisible (true)]
      public delegate void TreeDragFeedbackEventHander (object sender, TreeDragFeedbackEventArgs e);
}
