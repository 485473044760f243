/*
 * Public enum listing cell layouts: default, horizontal or vertical.
 */
using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   [ComVisible (true)]
      public enum eCellLayout
   {
      Default,
      Horizontal,
      Vertical,
   }
}
