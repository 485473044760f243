using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
   /// <summary>
   /// Represents a class that provides support for rendering the Super Tooltip form caption.
   /// </summary>
   [ComVisible (true)]
      public delegate void FormCaptionRendererEventHandler (object sender, FormCaptionRendererEventArgs e);
}
