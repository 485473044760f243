using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Specifies how style background image is painted.
   /// </summary>
   [ComVisible (true)]
      public enum eStyleBackgroundImage
   {
      /// <summary>
      /// Specifies that image is stretched accross entire control client rectangle.
      /// </summary>
      Stretch,
      /// <summary>
      /// Specifies that image is painted in the center of the target rectangle.
      /// </summary>
      Center,
      /// <summary>
      /// Specifies that image is tiled in target rectangle.
      /// </summary>
      Tile,
      /// <summary>
      /// Specifies that image is painted in the top-left corner of the target rectangle.
      /// </summary>
      TopLeft,
      /// <summary>
      /// Specifies that image is painted in the top-right corner of the target rectangle.
      /// </summary>
      TopRight,
      /// <summary>
      /// Specifies that image is painted in the bottom-left corner of the target rectangle.
      /// </summary>
      BottomLeft,
      /// <summary>
      /// Specifies that image is painted in the bottom-right corner of the target rectangle.
      /// </summary>
      BottomRight
   }
}
