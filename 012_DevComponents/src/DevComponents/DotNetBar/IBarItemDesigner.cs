using System.Runtime.InteropServices;

namespace DevComponents.DotNetBar
{
   /// <summary>
   /// Provides interface to custom BarItemDesigner.
   /// </summary>
   [ComVisible (true)]
      public interface IBarItemDesigner
   {
      /// <summary>
      /// Starts dragging the given item from outside the designer.
      /// </summary>
      void StartExternalDrag (BaseItem item);
   }
}
