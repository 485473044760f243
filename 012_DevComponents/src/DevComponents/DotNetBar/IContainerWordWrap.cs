using System.Runtime.InteropServices;

namespace DevComponents.DotNetBar
{
   /// <summary>
   /// Provides interface to the containers that support word wrap property.
   /// </summary>
   [ComVisible (true)]
      public interface IContainerWordWrap
   {
      /// <summary>
      /// Gets or sets a value indicating whether sub items of the container are wrapping.
      /// </summary>
      bool WordWrapSubItems { get; set; }
   }
}
