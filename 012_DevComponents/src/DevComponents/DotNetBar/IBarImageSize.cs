using System.Runtime.InteropServices;

namespace DevComponents.DotNetBar
{
   /// <summary>
   /// Represents an interface that allows auto-theming determination of the ImageSize requirements.
   /// </summary>
   [ComVisible (true)]
      public interface IBarImageSize
   {
      /// <summary>
      /// Gets/Sets size of the toolbar and menu item images.
      /// </summary>
      eBarImageSize ImageSize { get; set; }
   }
}
