using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Specifies alignment of the cell part as it relates to definition rectangle.
   /// </summary>
   [ComVisible (true)]
      public enum eCellPartAlignment
   {
      /// <summary>
      /// Aligns cell part to left-center.
      /// </summary>
      NearCenter,
      /// <summary>
      /// Aligns cell part to right-center.
      /// </summary>
      FarCenter,
      /// <summary>
      /// Aligns cell part to left-top.
      /// </summary>
      NearTop,
      /// <summary>
      /// Aligns cell part to center-top.
      /// </summary>
      CenterTop,
      /// <summary>
      /// Aligns cell part to right-top.
      /// </summary>
      FarTop,
      /// <summary>
      /// Aligns cell part to left-bottom.
      /// </summary>
      NearBottom,
      /// <summary>
      /// Aligns cell part to center-bottom.
      /// </summary>
      CenterBottom,
      /// <summary>
      /// Aligns cell part to right-bottom.
      /// </summary>
      FarBottom,
      /// <summary>
      /// Indicates default alignment that can be controlled by the style or other part properties. It usually translates to cell alignment.
      /// </summary>
      Default
   }
}
