using System.Windows.Forms;

namespace ClientExam.UserControls
{
    public class MyListView : ListView
    {
        /// <summary>
        /// This hides ListView's own Scroll member with an event of the same name.
        /// </summary>
        public event ScrollEventHandler Scroll;


        /// <summary>
        /// Raises our own Scroll event.  Note that the scrollbar event args don't contain
        /// information about which control the scrollbar is associated
        /// with, so this control is passed as the sender.
        /// </summary>
        /// <param name="e"></param>
        protected virtual void OnScroll(ScrollEventArgs e)
        {
            if (Scroll != null)
            {
                Scroll(this, e);
            }
        }

        /// <summary>
        /// The base is called first, so the list has already moved when subscribers hear of the
        /// scroll.
        /// </summary>
        protected override void WndProc(ref Message m)
        {
            base.WndProc(ref m);
            switch (m.Msg)
            {
                case 0x115:     // WM_VSCROLL
                    // The low word of WParam holds the scroll request code. The new position is
                    // not taken from the message, and 0 is passed instead.
                    OnScroll(new ScrollEventArgs((ScrollEventType)(m.WParam.ToInt32() & 0xFFFF), 0));
                    break;
            }
        }
    }
}
