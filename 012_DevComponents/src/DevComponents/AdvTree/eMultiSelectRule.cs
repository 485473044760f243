using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Specifies the rule for multi-node selection.
   /// </summary>
   [ComVisible (true)]
      public enum eMultiSelectRule
   {
      /// <summary>
      /// After the first node is selected, only nodes sharing the same parent can be selected.
      /// </summary>
      SameParent,

      ///<summary>
      /// Any node can be selected regardless of its parent.
      /// </summary>
      AnyNode,
   }
}
