using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    /// <summary>
    /// Represents the method that will handle rendering requests for the CheckBoxItem.
    /// </summary>
    /// <param name="sender">Event sender.</param>
    /// <param name="e">Event arguments.</param>
    [ComVisible (true)]
    public delegate void CheckBoxItemRendererEventHandler (object sender, CheckBoxItemRenderEventArgs e);
}
