/*
 * Event data carrying one PaletteConfig.DrawType, set at construction; Palette raises it when a
 * draw-mode button is selected.
 */
using System;
using examdata.client.examProperties.answers;

namespace examlib.UserControls.ColorPicUI
{
	public class DrawModeChangeEventArgs : EventArgs
	{
		private PaletteConfig.DrawType _mode;

		public PaletteConfig.DrawType Mode
		{
			get
			{
				return _mode;
			}
		}

		public DrawModeChangeEventArgs(PaletteConfig.DrawType mode)
		{
			_mode = mode;
		}
	}
}
