/*
 * A bordered contact tile showing a picture, a name, a scrollable description and a tick image.
 * Clicking any part of the tile toggles the tick and raises checkChanged. It starts checked, with
 * the tick shown.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace LanviRo
{
    public partial class SharpContactDisplay : System.Windows.Forms.UserControl
    {
        public SharpContactDisplay()
        {
            InitializeComponent();
        }

        bool isCheck=true;

        public bool isChecked()
        {
            return isCheck;
        }

        public void setChecked(bool p_chk)
        {
            // Stores the inverse because check() flips it back. For example, setChecked(false)
            // sets true here, and check() then clears the image and leaves the flag false.
            isCheck=!p_chk;
            check();
        }

        void check()
        {
            if (isCheck)
            {
                lblCheck.Image = null;
                isCheck = false;
            }
            else
            {
                lblCheck.Image = LanviRo.Properties.Resources.CheckTick;
                isCheck=true;
            }
        }

        // Event for checking/unchecking
        public event EventHandler checkChanged;
        private void lblCheck_Click(object sender, EventArgs e)
        {
            check();
            
            // Raised after toggling, with null event data, so handlers read the new state through
            // isChecked.
            if (checkChanged != null)
                checkChanged(this, null);
        }
    }
}
