/*
 * Event data carrying one color, set at construction and exposed read-only through color.
 */
using System;
using System.Drawing;

namespace examlib.UserControls.ColorPicUI
{
	public class ColorChangeEventArgs : EventArgs
	{
		private Color _col;

		public Color color
		{
			get
			{
				return _col;
			}
		}

		public ColorChangeEventArgs(Color p_col)
		{
			_col = p_col;
		}
	}
}
