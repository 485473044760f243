using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    /// <summary>
    /// Represents the method that will handle the CheckBoxChange event.
    /// </summary>
    /// <param name="sender">Event source.</param>
    /// <param name="e">Event arguments.</param>
    [ComVisible (true)]
    public delegate void CheckBoxChangeEventHandler (object sender, CheckBoxChangeEventArgs e);
}
