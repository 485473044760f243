/*
 * A modal choice box shown when an imported file's name clashes with one already stored: it shows
 * the existing and new images on two buttons. The reuse button closes with DialogResult.No; the
 * rename button reveals a name box and OK button, and OK closes with DialogResult.Yes only after a
 * valid new name is typed, which the caller then reads through getNewName.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace ClientExam.GeneralUseControls
{
    public partial class ImageChoiceDialogBox : DevComponents.DotNetBar.Office2007Form
    {
        /// <summary>
        /// The fields are set before InitializeComponent, and the designer's fixed texts and images
        /// are then overwritten with translated phrases and the two supplied images.
        /// </summary>
        public ImageChoiceDialogBox(Image p_existImg, Image p_newImg, string p_newName)
        {
            existImg = p_existImg;
            newImg = p_newImg;
            newName = p_newName;
            InitializeComponent();

            this.Icon = Properties.Resources.taltetraIcon;
            lblQuestion.Text = ClientShell.getLanguagePhrase("Duplicate name already exists, please pick an option.");
            btn1.Text = ClientShell.getLanguagePhrase("Reuse File already Imported.");
            btn2.Text = ClientShell.getLanguagePhrase("Use new File and Rename.");
            this.Text = ClientShell.getLanguagePhrase("Name Already Exists");
            btn1.Image = existImg;
            btn2.Image = newImg;
            txtFilename.Text = newName;
            txtFilename.Visible = false;
        }

        private void btn1_Click(object sender, EventArgs e)
        {
            this.DialogResult = System.Windows.Forms.DialogResult.No;
        }

        private void btn2_Click(object sender, EventArgs e)
        {
            // Pressing the button again hides the name box and OK button, so the dialog goes back
            // to its two-choice state.
            if (!txtFilename.Visible)
            {
                // The box is reset to the clashing name each time it opens, so earlier edits are
                // discarded.
                txtFilename.Text = newName;
                txtFilename.Visible = true;
                btnAccept.Visible = true;
                btn2.Checked = true;
            }
            else
            {
                txtFilename.Visible = false;
                btnAccept.Visible = false;
                btn2.Checked = false;
            }
        }

        public string getNewName()
        {
            return txtFilename.Text;
        }

        private void txtFilename_PreviewKeyDown(object sender, PreviewKeyDownEventArgs e)
        {
            // Enter only moves focus to OK; the user still has to click it.
            if (e.KeyCode == Keys.Return)
            {
                btnAccept.Focus();
            }
        }

        private void btnAccept_Click(object sender, EventArgs e)
        {
            // A name must be at least two characters and differ from the clashing one; otherwise
            // the click does nothing and the dialog stays open.
            if (!String.IsNullOrEmpty(txtFilename.Text) && txtFilename.Text.Length > 1 && !(txtFilename.Text.Equals(newName)))
            {
                this.DialogResult = System.Windows.Forms.DialogResult.Yes;
            }
        }

        private Image existImg, newImg;
        private string newName;
    }
}
