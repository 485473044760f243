using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Specifies the type of the node connector object.
   /// </summary>
   [ComVisible (true)]
      public enum eNodeConnectorType
   {
      /// <summary>
      /// Connector is a line.
      /// </summary>
      Line
   }
}
