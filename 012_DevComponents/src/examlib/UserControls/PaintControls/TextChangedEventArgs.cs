/*
 * Carries the text box's text when TextInput raises TextChange.
 */
using System;

namespace examlib.UserControls.PaintControls
{
    public class TextChangedEventArgs : EventArgs
    {
        private string szText = string.Empty;

        public TextChangedEventArgs(string text)
        { szText = text; }

        public string Text
        { get { return szText; } }
    }
}
