using System.Runtime.InteropServices;

namespace DevComponents.DotNetBar
{
   /// <summary>
   /// Returns reference to the IBarItemDesigner interface that is implemented by the Designer.
   /// </summary>
   [ComVisible (true)]
      public interface IBarDesignerServices
   {
      /// <summary>
      /// Gets or sets reference to the designer.
      /// </summary>
      IBarItemDesigner Designer { get; set; }
   }
}
