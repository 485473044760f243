using System;
using System.Windows.Forms;
namespace ClientExam.GeneralUseControls
{
    /// <summary>
    /// Holds back the layout of a control while a batch of changes is made, so they show in one
    /// repaint (painting waits for the message loop in any case).
    /// </summary>
    internal class DrawingControl
    {
        public static void SuspendDrawing(Control parent)
        {
            parent.SuspendLayout();
        }

        public static void ResumeDrawing(Control parent)
        {
            parent.ResumeLayout(true);
            // Refresh repaints the batch at once.
            parent.Refresh();
        }
    }
}
