using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Defines single method indended for Node itself to notify internal objects of changes.
   /// </summary>
   [ComVisible (true)]
      public interface INodeNotify
   {
      /// <summary>
      /// Called when expanded property has changed.
      /// </summary>
      void ExpandedChanged (Node node);
      /// <summary>
      /// Before-events take cancellable arguments, so the listener can veto collapse or expand.
      /// After-events only report it.
      /// </summary>
      void OnBeforeCollapse (AdvTreeNodeCancelEventArgs e);
      void OnBeforeExpand (AdvTreeNodeCancelEventArgs e);
      void OnAfterCollapse (AdvTreeNodeEventArgs e);
      void OnAfterExpand (AdvTreeNodeEventArgs e);
   }
}
