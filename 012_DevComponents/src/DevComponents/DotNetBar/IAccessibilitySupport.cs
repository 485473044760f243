using System.Runtime.InteropServices;

namespace DevComponents.DotNetBar
{
   /// <summary>
   /// Provides item accessibility support.
   /// </summary>
   [ComVisible (true)]
      public interface IAccessibilitySupport
   {
      /// <summary>
      /// Gets or sets default action item for the Accessibility support.
      /// </summary>
      BaseItem DoDefaultActionItem { get; set; }
   }
}
