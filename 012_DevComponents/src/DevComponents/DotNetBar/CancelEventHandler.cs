using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    /// <summary>
    /// Represents the method that will handle the OnCancel event.
    /// </summary>
    /// <param name="sender">Event sender.</param>
    /// <param name="e">Event arguments.</param>
    [ComVisible (true)]
    public delegate void CancelIntValueEventHandler (object sender, CancelIntValueEventArgs e);

    /// <summary>
    /// Represents the method that will handle the OnCancel event.
    /// </summary>
    /// <param name="sender">Event sender.</param>
    /// <param name="e">Event arguments.</param>
    [ComVisible (true)]
    public delegate void CancelObjectValueEventHandler (object sender, CancelObjectValueEventArgs e);
}
