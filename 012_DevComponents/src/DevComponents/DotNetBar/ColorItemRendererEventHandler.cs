using System.Runtime.InteropServices;

namespace DevComponents.DotNetBar
{
    /// <summary>
    /// Represents the method that will handle rendering requests for the ColorPickerDropDown Item.
    /// </summary>
    /// <param name="sender">Event sender.</param>
    /// <param name="e">Event arguments.</param>
    [ComVisible (true)]
    public delegate void ColorItemRendererEventHandler (object sender, ColorItemRendererEventArgs e);
}
