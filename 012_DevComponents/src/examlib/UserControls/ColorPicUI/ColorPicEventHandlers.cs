using System;

namespace examlib.UserControls.ColorPicUI
{
    // The palette's events, passed on by the colour-picture control.
    public delegate void ColorChangeEventHandler(object sender, ColorChangeEventArgs e);
    public delegate void PenWidthChangeEventHandler(object sender, PenWidthChangeEventArgs e);
    public delegate void DrawModeChangeEventHandler(object sender, DrawModeChangeEventArgs e);
    public delegate void ResetChangeEventHandler(object sender, EventArgs e);
}
