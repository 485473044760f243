using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Enumerates tree actions.
   /// </summary>
   [ComVisible (true)]
      public enum eTreeAction
   {
      /// <summary>
      /// Indicates that Action is keyboard action.
      /// </summary>
      Keyboard,
      /// <summary>
      /// Indicates that Action is mouse action.
      /// </summary>
      Mouse,
      /// <summary>
      /// Use this action when collapsing a tree node.
      /// </summary>
      Collapse,
      /// <summary>
      /// Use this action when expanding a tree node.
      /// </summary>
      Expand,
      /// <summary>
      /// Use this action when node has been selected through code using SelectedNode.
      /// </summary>
      Code
   }
}
