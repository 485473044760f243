using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
	#region Event Arguments

    /// <summary>
    /// Provides the event arguments used when rendering a form caption.
    /// </summary>
	[ComVisible(true)]
	public class FormCaptionRendererEventArgs : EventArgs
	{
		/// <summary>
		/// Specifies the Graphics device to use when painting.
		/// </summary>
		public Graphics Graphics;

		/// <summary>
		/// Gets or sets the bounds that need to be repainted.
		/// </summary>
		public Rectangle Bounds = Rectangle.Empty;


		/// <summary>
		/// Specifies the form to render.
		/// </summary>
        public Form Form;

		/// <summary>
		/// Creates new instance of FormCaptionRendererEventArgs
		/// </summary>
		/// <param name="g">Graphics</param>
		/// <param name="bounds">Bounds</param>
		/// <param name="form">Form</param>
        public FormCaptionRendererEventArgs(Graphics g, Rectangle bounds, Form form)
		{
			// Stores the caller's Graphics as given; handlers draw through it and should not
			// dispose it, since painting continues with the same surface.
			Graphics = g;
			// Bounds is the area needing repaint, which can be smaller than the whole caption, so
			// handlers may limit drawing to it.
			Bounds = bounds;
            Form = form;
		}
	}
	#endregion
}
