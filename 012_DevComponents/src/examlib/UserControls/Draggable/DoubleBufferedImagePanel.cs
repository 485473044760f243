using DevComponents.DotNetBar;

namespace examlib.UserControls.Draggable
{
    /// <summary>
    /// This panel is just used as background image, 
    /// anything else wants to be drawn onto it.
    /// </summary>
    public class DoubleBufferedImagePanel : PanelEx
    {
        public DoubleBufferedImagePanel()
        {
            this.DoubleBuffered = true;

            var tmp = this.Handle; //save annoying blank panel at start
        }

        /// <summary>
        /// Read-only through this type. Code holding the panel as PanelEx or Control can still set
        /// the size.
        /// </summary>
        public new System.Drawing.Size Size
        { get { return base.Size; } }
    }
}
