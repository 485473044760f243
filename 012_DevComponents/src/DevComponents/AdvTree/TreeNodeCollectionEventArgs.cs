using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Represents event arguments for events raised by the NodeCollection when
   /// node object is inserted or removed from the collection.
   /// </summary>
   [ComVisible (true)]
      public delegate void TreeNodeCollectionEventHandler (object sender, TreeNodeCollectionEventArgs e);
}
