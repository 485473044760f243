/*
 * Contract for items that raise their own serialize and deserialize events, with Invoke methods to
 * fire them and flags telling callers whether any handler is attached.
 */
using System.Runtime.InteropServices;

namespace DevComponents.DotNetBar
{
   /// <summary>
   /// Defines interface for the custom serialization implementation.
   /// </summary>
   [ComVisible (true)]
      public interface ICustomSerialization
   {
      event SerializeItemEventHandler SerializeItem;

      event SerializeItemEventHandler DeserializeItem;

      void InvokeSerializeItem (SerializeItemEventArgs e);

      void InvokeDeserializeItem (SerializeItemEventArgs e);

      bool HasSerializeItemHandlers { get; }

      bool HasDeserializeItemHandlers { get; }
   }
}
