using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Specifies the type of the expand part of the node
   /// </summary>
   [ComVisible (true)]
      public enum eExpandButtonType
   {
      /// <summary>
      /// Ellipse shape
      /// </summary>
      Ellipse,
      /// <summary>
      /// Rectangle shape.
      /// </summary>
      Rectangle,
      /// <summary>
      /// Image assigned to the expand part.
      /// </summary>
      Image,
      /// <summary>
      /// Triangle shape.
      /// </summary>
      Triangle
   }
}
