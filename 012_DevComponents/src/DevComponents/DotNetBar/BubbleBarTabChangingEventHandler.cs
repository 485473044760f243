using System.Runtime.InteropServices;

namespace DevComponents.DotNetBar
{
   /// <summary>
   /// Represents method that will handle the BubbleBar control bubble bar tab switching.
   /// </summary>
   /// <param name="sender">Event sender.</param>
   /// <param name="e">Event arguments.</param>
   [ComVisible (true)]
      public delegate void BubbleBarTabChangingEventHadler (object sender, BubbleBarTabChangingEventArgs e);
}
