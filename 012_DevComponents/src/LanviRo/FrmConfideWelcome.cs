/*
 * Shows a welcome screen with a logo, a heading and a description, and passes its captions through
 * the LanguagePhrase translator on load. Callers set the description and logo before showing it.
 * Continue records the window position in loc, and both buttons end the modal dialog.
 */
using System;
using System.Windows.Forms;
using ApplicationDataDLL;

namespace LanviRo
{
    public partial class FrmConfideWelcome : DevComponents.DotNetBar.Office2007Form
    {
        public delegate string delLanguageString(string str);

        public event delLanguageString LanguagePhrase;
        private string welcomeText;
        public FrmConfideWelcome()
        {
            InitializeComponent();

        }

        public IntPtr getHandle()
        {
            return this.Handle;
        }

        private void FrmReportAbuse_Load(object sender, EventArgs e)
        {

            Text = GetPhrase("Confide");
            btncancel.Text = GetPhrase("Exit");
            btnContinue.Text = GetPhrase("Continue");

            lblWelcome.Text = GetPhrase("Welcome");
            // Replaces the designer placeholder with whatever setWelcomeText stored, even if it
            // was never called.
            lblWelcomeDesc.Text = welcomeText;
        }

        internal String GetPhrase(String p)
        {
            // With no subscriber the key itself is returned, so the English captions appear.
            if (LanguagePhrase != null)
            {
                return LanguagePhrase(p);
            }
            else
            {
                return p;
            }
        }

        public void setSchoolLogo(System.Drawing.Image img)
        {
            lblSchoolLogo.Image = clsUtils.scaleImageDownWtAspectRatio(img, lblSchoolLogo.Size);
        }

        public void setWelcomeText(string str)
        {
            welcomeText = str;
            lblWelcomeDesc.Text = welcomeText;
        }

        private void btncancel_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
        }

        private void btnContinue_Click(object sender, EventArgs e)
        {
            // loc stays Point.Empty unless the user leaves by Continue.
            loc = (this).Location;
            DialogResult = DialogResult.OK;
        }
    }
}
