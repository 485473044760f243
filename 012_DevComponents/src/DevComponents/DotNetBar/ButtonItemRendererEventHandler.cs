using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    /// <summary>
    /// Represents the method that will handle rendering requests for the ButtonItem.
    /// </summary>
    /// <param name="sender">Event sender.</param>
    /// <param name="e">Event arguments.</param>
    [ComVisible (true)]
    public delegate void ButtonItemRendererEventHandler (object sender, ButtonItemRendererEventArgs e);
}
