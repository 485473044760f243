using System.Runtime.InteropServices;

namespace DevComponents.DotNetBar
{
    /// <summary>
    /// Represents the method that will handle the series of control events.
    /// </summary>
    [ComVisible (true)]
    public delegate void ClickEventHandler (object sender, ClickEventArgs e);
}
