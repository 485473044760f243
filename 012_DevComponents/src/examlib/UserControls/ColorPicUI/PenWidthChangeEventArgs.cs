/*
 * Event data carrying one pen width, set at construction; Palette sends the erase pen's width.
 */
using System;

namespace examlib.UserControls.ColorPicUI
{
	public class PenWidthChangeEventArgs : EventArgs
	{
		private float _width;

		public float width
		{
			get
			{
				return _width;
			}
		}

		public PenWidthChangeEventArgs(float p_width)
		{
			_width = p_width;
		}
	}
}
