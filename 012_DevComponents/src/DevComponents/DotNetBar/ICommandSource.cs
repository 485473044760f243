using System.Runtime.InteropServices;

namespace DevComponents.DotNetBar
{
   /// <summary>
   /// Provides Command binding interface for the items that support commands.
   /// </summary>
   [ComVisible (true)]
      public interface ICommandSource
   {
      /// <summary>
      /// Gets or sets command object associated with the item.
      /// </summary>
      ICommand Command { get; set; }
      /// <summary>
      /// Gets or sets the parameter to pass to the Command property.
      /// </summary>
      object CommandParameter { get; set; }
   }
}
