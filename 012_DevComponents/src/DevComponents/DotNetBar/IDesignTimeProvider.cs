using System.Drawing;
using System.Runtime.InteropServices;

namespace DevComponents.DotNetBar
{
   /// <summary>
   /// Allows object specific support for VS.NET Designtime.
   /// </summary>
   [ComVisible (true)]
      public interface IDesignTimeProvider
   {
      /// <summary>
      /// Calculates the desired index for a new button given a SCREEN coordinate.
      /// </summary>
      /// <param name="pScreen"></param>
      /// <param name="DragItem"></param>
      /// <returns></returns>
      InsertPosition GetInsertPosition (System.Drawing.Point pScreen, BaseItem DragItem);

      /// <summary>
      /// Toggles the drop-indicator.
      /// </summary>
      /// <param name="iPos"></param>
      /// <param name="Before"></param>
      void DrawReversibleMarker (int iPos, bool Before);

      /// <summary>
      /// Retrieves where the item should be dropped.
      /// </summary>
      void InsertItemAt (BaseItem objItem, int iPos, bool Before);
   }
}
