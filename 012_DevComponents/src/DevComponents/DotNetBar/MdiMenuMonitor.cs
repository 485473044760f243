/*
 * Intercepts a window's MDI menu set and refresh messages and raises MdiMenuChanged for each one
 * before default handling.
 */
using System;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    /// <summary>
    /// Watches a window for MDI menu set and refresh messages.
    /// </summary>
    internal class MdiMenuMonitor : NativeWindow
    {
        public event EventHandler MdiMenuChanged;
        /// <summary>
        /// One-shot flag: the next matching message is swallowed after the event fires, and the
        /// flag then clears itself.
        /// </summary>
        public bool SuppressNextMessage = false;

        private const int WM_MDISETMENU = 0x230;
        private const int WM_MDIREFRESHMENU = 0x234;

        protected override void WndProc(ref Message m)
        {
            if (m.Msg == WM_MDISETMENU || m.Msg == WM_MDIREFRESHMENU)
            {
                if (MdiMenuChanged != null)
                    MdiMenuChanged(this, new EventArgs());

                if (SuppressNextMessage)
                {
                    SuppressNextMessage = false;
                    return;
                }
            }
            // Other messages, and matching ones when not suppressed, go on to default processing.
            base.WndProc(ref m);
        }
    }
}
