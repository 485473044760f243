using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
namespace ClientExam.GeneralUseControls
{
    /// <summary>
    /// Stops and restarts painting of a control so a batch of changes shows in one repaint.
    /// </summary>
    internal class DrawingControl
    {
        [DllImport("user32.dll")]
        public static extern int SendMessage(IntPtr hWnd, int wMsg, bool wParam, int lParam);

        private const int WM_SETREDRAW = 11;

        public static void SuspendDrawing(Control parent)
        {
            SendMessage(parent.Handle, WM_SETREDRAW, false, 0);
        }

        public static void ResumeDrawing(Control parent)
        {
            SendMessage(parent.Handle, WM_SETREDRAW, true, 0);
            // Redraw alone does not repaint what was hidden, so Refresh forces it.
            parent.Refresh();
        }
    }
}
