/*
 * Runs a reporting dialog where the user writes an issue, ticks one or more recipient contacts,
 * and either stays anonymous or gives a name, email and phone with preferred contact methods. The
 * host configures the form before showing it: it can subscribe LanguagePhrase for translated text,
 * call setDisableAnonymousReporting, set loc, and call setSharpContacts and then setImages to fill
 * the recipient panel. Load translates the labels and picks the anonymous or contact layout.
 * Submit validates the input and closes the form with OK; validation messages replace the whole
 * form with messagePanel until OK is pressed. Afterwards the host reads the results through
 * getIssue, getSendTo, IsAnonymous and getContactDetails.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using ApplicationDataDLL;
using DevComponents.DotNetBar;

namespace LanviRo
{
    public partial class FrmReportConfide : Office2007Form
    {
        /// <summary>
        /// Read only in Load, so setDisableAnonymousReporting has to be called before the form is
        /// shown for it to take effect.
        /// </summary>
        private bool disableAnonymousReporting = false;
        /// <summary>
        /// If the host sets this before Load, it replaces the designer's CenterParent start
        /// position. Point.Empty means the position is left as it is.
        /// </summary>
        public System.Drawing.Point loc = System.Drawing.Point.Empty;
        public FrmReportConfide()
        {
            InitializeComponent();

            // Pointing at the recipient panel gives it focus, which lets the mouse wheel scroll
            // its AutoScroll list.
            pnlSendTo.MouseEnter += pnlSendTo_MouseEnter;
        }

        private void FrmReportConfide_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Removes the focus handlers added in the constructor and in setSharpContacts. The
            // loop casts every child of pnlSendTo, which only holds SharpContactDisplay controls.
            pnlSendTo.MouseEnter -= pnlSendTo_MouseEnter;

            foreach (SharpContactDisplay con in pnlSendTo.Controls)
            {
                con.MouseEnter -= contact_MouseEnter;
            }
        }

        private void FrmReportAbuse_Load(object sender, EventArgs e)
        {
            this.Text = getPhrase("Confide");
            lblIssue.Text = getPhrase("Please detail the issue you wish to report") + ":";
            lblSendTo.Text = getPhrase("Please select who you wish to send your report to") + ":";
            lblAnonymous.Text = getPhrase("Do you wish to remain anonymous?");
            lblPref.Text = getPhrase("Please contact me by");
            lblConName.Text = getPhrase("Name");
            lblConEmail.Text = getPhrase("Email");
            lblConPhone.Text = getPhrase("Phone");
            chkAnonYes.Text = getPhrase("Yes");
            chkEmail.Text = getPhrase("Email");
            chkPhone.Text = getPhrase("Phone");
            chkText.Text = getPhrase("Text");
            btnCancel.Text = getPhrase("Cancel");
            btnSubmit.Text = getPhrase("Submit");
            chkInPerson.Text = getPhrase("In Person");
            OkBtn.Text = getPhrase("OK");

            chkEmail.Enabled = false;
            chkPhone.Enabled = false;
            chkText.Enabled = false;
            chkInPerson.Enabled = false;

            // If anonymity is disabled, Checked is set to false, which it already is from the
            // designer, so chkAnonYes_Click does not run. The contact fields then stay as the
            // designer laid them out, and the preference boxes are shown.
            if (disableAnonymousReporting)
            {
                chkAnonYes.Checked = false;
                lblAnonymous.Visible = false;
                chkAnonYes.Visible = false;
                txtConEmail.Text = "";
                txtConName.Text = "";
                txtConPhone.Text = "";
                lblPref.Visible = true;
                chkEmail.Visible = true;
                chkPhone.Visible = true;
                chkText.Visible = true;
                chkInPerson.Visible = true;
            }
            else
            {
                chkEmail.Enabled = false;
                chkPhone.Enabled = false;
                chkText.Enabled = false;

                txtConEmail.Text = "";
                txtConName.Text = "";
                txtConPhone.Text = "";
                lblPref.Visible = false;
                chkEmail.Visible = false;
                chkPhone.Visible = false;
                chkText.Visible = false;
                chkInPerson.Visible = false;

                // Checked changes from the designer default of false to true, so this fires
                // chkAnonYes_Click, which hides the contact fields and shrinks the form to a
                // height of 455.
                chkAnonYes.Checked = true;
            }

            if (!loc.IsEmpty)
            {
                this.Location = loc;
            }
        } 

        public delegate string delLanguageString(string str);
        public event delLanguageString LanguagePhrase;

        /// <summary>
        /// Without a LanguagePhrase subscriber, the English key itself is shown, so every text on
        /// the form works untranslated.
        /// </summary>
        private string getPhrase(string p)
        {
            if (LanguagePhrase != null)
            {
                return LanguagePhrase(p);
            }
            else
            {
                return p;
            }
        }

        public IntPtr getHandle()
        {
            return this.Handle;
        }

        public void setDisableAnonymousReporting(bool val)
        {
            this.disableAnonymousReporting = val;
        }

        public void setSchoolLogo(Image img)
        {
            lblSchoolLogo.Image = clsUtils.scaleImageDownWtAspectRatio(img, lblSchoolLogo.Size);
        }

        /// <summary>
        /// Parses text split on the character with code 1 as username/base64-image pairs, starting
        /// at element 1; element 0 is skipped. For example, "x", "u1", "img" gives one pass with i
        /// = 1 that sets the picture of the contact tagged "u1". A trailing unpaired element is
        /// ignored because the loop needs i + 1 &lt; Length.
        /// </summary>
        public void setImages(String imageData)
        {
            if (imageData == null)
            {
                return;
            }
            String[] ary = imageData.Split((char)1);

            for (int i = 1; i + 1 < ary.Length; i += 2)
            {
                // An empty username is skipped, and so is a username that matches no contact. Only
                // the first contact whose Tag equals the username gets the image.
                if (!String.IsNullOrEmpty(ary[i]))
                {
                    foreach (Control ctrl in pnlSendTo.Controls)
                    {
                        if (ctrl.GetType() == typeof(SharpContactDisplay) && (String)((SharpContactDisplay)ctrl).Tag == ary[i])
                        {
                            Image imgTmp = clsUtils.ImageFromBase64Str(ary[i + 1]);
                            ((SharpContactDisplay)ctrl).lblImg.Image = clsUtils.scaleImageDownWtAspectRatio(imgTmp, ((SharpContactDisplay)ctrl).lblImg.Size);
                            break;
                        }
                    }
                }
            }
        }

        private Size sharpSize = new Size(434, 80);

        /// <summary>
        /// Rebuilds the recipient list from scratch, so setImages has to be called after this
        /// method because it matches on the Tag values set here.
        /// </summary>
        public void setSharpContacts(List<clsApplicationData.clsTaltetraSettings.clsSharpContact> contacts)
        {
            pnlSendTo.Controls.Clear();
            
            int topPos = 1;
            // With exactly one contact, that contact keeps its default checked state; with two or
            // more, each one is explicitly unchecked.
            bool checkIt = (contacts.Count == 1);

            foreach (clsApplicationData.clsTaltetraSettings.clsSharpContact con in contacts)
            {
                SharpContactDisplay sharpContact = new SharpContactDisplay();

                sharpContact.lblDesc.Text = con.desc;
                // Falls back to the username when the display name is empty. The username is also
                // stored in Tag, and getSendTo returns the Tag values.
                sharpContact.lblName.Text = !String.IsNullOrEmpty(con.name)?con.name:con.username;
                sharpContact.Size = sharpSize;
                sharpContact.Tag = con.username;
                sharpContact.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;

                if (!checkIt)
                {
                    sharpContact.setChecked(false);
                }

                pnlSendTo.Controls.Add(sharpContact);
                sharpContact.Location = new System.Drawing.Point(1, topPos);
                // Stacks the displays with a 1-pixel gap. With the 80-pixel height from sharpSize,
                // the tops fall at 1, 82, 163 and so on.
                topPos += (sharpContact.Height + 1);

                sharpContact.checkChanged += con_checkChanged;
                sharpContact.MouseEnter += contact_MouseEnter;
            }
        }

        int chkCount = 0;
        private void con_checkChanged(object sender, EventArgs e)
        {
            if (sender.GetType() == typeof(SharpContactDisplay))
            {
                SharpContactDisplay val = (SharpContactDisplay)sender;

                if (val.isChecked())
                {
                    chkCount++;
                }
                else
                {
                    chkCount--;
                }
            }
        }

        public String getIssue()
        {
            return txtIssue.Text;
        }

        /// <summary>
        /// Returns the Tags of the checked contacts joined by commas, for example "userA,userB". If
        /// no contact is checked it returns an empty string.
        /// </summary>
        public String getSendTo()
        {
            StringBuilder sb = new StringBuilder();
            foreach(SharpContactDisplay con in pnlSendTo.Controls)
            {
                if (con.isChecked())
                {
                    if (sb.Length > 0)
                    {
                        sb.Append(",");
                    }
                    sb.Append((String)con.Tag);
                }
            }
            return sb.ToString();
        }

        public Boolean IsAnonymous()
        {
            return chkAnonYes.Checked;
        }

        /// <summary>
        /// For an anonymous report, returns an empty string. Otherwise it builds three
        /// CRLF-terminated lines, such as "Name: Sam", "Email: &lt;blank&gt;" and "Phone: 0123". A
        /// fourth line listing the ticked contact methods is added only if at least one method is
        /// ticked, and each method in it is followed by ", ".
        /// </summary>
        public String getContactDetails()
        {
            if (chkAnonYes.Checked)
            {
                return "";
            }

            StringBuilder sb = new StringBuilder();

            sb.Append(getPhrase("Name"));
            sb.Append(": ");
            if (!String.IsNullOrEmpty(txtConName.Text))
            {
                sb.Append(txtConName.Text);
            }
            else
            {
                sb.Append("<");
                sb.Append(getPhrase("blank"));
                sb.Append(">");
            }
            sb.Append("\r\n");

            sb.Append(getPhrase("Email"));
            sb.Append(": ");
            if (!String.IsNullOrEmpty(txtConEmail.Text))
            {
                sb.Append(txtConEmail.Text);
            }
            else
            {
                sb.Append("<");
                sb.Append(getPhrase("blank"));
                sb.Append(">");
            }
            sb.Append("\r\n");

            sb.Append(getPhrase("Phone"));
            sb.Append(": ");
            if (!String.IsNullOrEmpty(txtConPhone.Text))
            {
                sb.Append(txtConPhone.Text);
            }
            else
            {
                sb.Append("<");
                sb.Append(getPhrase("blank"));
                sb.Append(">");
            }
            sb.Append("\r\n");

            if (chkEmail.Checked || chkInPerson.Checked || chkPhone.Checked || chkText.Checked)
            {
                sb.Append(getPhrase("To be contacted"));
                sb.Append(": ");

                if (chkEmail.Checked)
                {
                    sb.Append(getPhrase("email") + ", ");
                }
                if (chkPhone.Checked)
                {
                    sb.Append(getPhrase("phone") + ", ");
                }
                if (chkText.Checked)
                {
                    sb.Append(getPhrase("text") + ", ");
                }
                if (chkInPerson.Checked)
                {
                    sb.Append(getPhrase("in person") + ", ");
                }
            }

            return sb.ToString();
        }

        private void btnSubmit_Click(object sender, EventArgs e)
        {
            // Recounts the checked contacts directly from the panel at submit time.
            int checkCount = 0;
            foreach (SharpContactDisplay con in pnlSendTo.Controls)
            {
                if (con.isChecked())
                {
                    checkCount++;
                }
            }

            if (checkCount == 0)
            {
                ShowMessage(getPhrase("You must send your Report to a minimum of 1 user"));
                return;
            }

            // The description must be at least 5 characters long; "abcd" is rejected and "abcde"
            // is accepted.
            if (txtIssue.Text.Length < 5)
            {
                ShowMessage(getPhrase("Please type a longer description of your Issue"));
                return;
            }

            if (!chkAnonYes.Checked)
            {
                if (txtConName.Text.Length < 3)
                {
                    ShowMessage(getPhrase("Please type a contact name longer than 2 characters"));
                    return;
                }

                // Passes if there is no email and Email is not ticked, or if the email is valid.
                // It fails only when text is present but invalid, for example "a@b".
                if (!(chkEmail.Checked || !String.IsNullOrEmpty(txtConEmail.Text)) || IsValidEmail(txtConEmail.Text))
                {
                    //OK
                }
                else
                {
                    ShowMessage(getPhrase("Please enter a valid contact email address"));
                    return;
                }

                // IsValidPhoneNumber only tests for non-empty text. In practice this fails only
                // when Phone or Text is ticked while the phone box is empty.
                if (!(chkPhone.Checked || chkText.Checked || !String.IsNullOrEmpty(txtConPhone.Text)) || IsValidPhoneNumber(txtConPhone.Text))
                {
                    //OK
                }
                else
                {
                    ShowMessage(getPhrase("Please enter a numeric phone number"));
                    return;
                }
            }

            // All done
            this.DialogResult = DialogResult.OK;
        }

        /// <summary>
        /// Shows the message in place of the form: messagePanel and normPanel both fill the client
        /// area, so only one of them is visible at a time. OkBtn_Click switches back.
        /// </summary>
        private void ShowMessage(String txt)
        {
            lblMessage.Text = txt;
            messagePanel.Visible = true;
            normPanel.Visible = false;
        }

        private void OkBtn_Click(object sender, EventArgs e)
        {
            normPanel.Visible = true;
            messagePanel.Visible = false;
        }

        /// <summary>
        /// Bound to CheckedChanged, so it runs on every toggle, including the one set during Load.
        /// </summary>
        private void chkAnonYes_Click(object sender, EventArgs e)
        {
            if (chkAnonYes.Checked)
            {
                // Clearing these boxes fires their TextChanged handlers, which disable and untick
                // chkEmail, chkPhone, chkText and chkInPerson.
                txtConEmail.Text = "";
                txtConName.Text = "";
                txtConPhone.Text = "";
            }

            // Each toggle resets the email, phone and text preferences to disabled and unticked.
            // They are re-enabled only when the TextChanged handlers see valid input again.
            chkEmail.Enabled = false;
            chkEmail.Checked = false;

            chkPhone.Enabled = false;
            chkPhone.Checked = false;

            chkText.Enabled = false;
            chkText.Checked = false;

            lblConEmail.Visible = !chkAnonYes.Checked;
            lblConName.Visible = !chkAnonYes.Checked;
            lblConPhone.Visible = !chkAnonYes.Checked;
            txtConEmail.Visible = !chkAnonYes.Checked;
            txtConName.Visible = !chkAnonYes.Checked;
            txtConPhone.Visible = !chkAnonYes.Checked;
            lblPref.Visible = !chkAnonYes.Checked;
            chkEmail.Visible = !chkAnonYes.Checked;
            chkPhone.Visible = !chkAnonYes.Checked;
            chkText.Visible = !chkAnonYes.Checked;
            chkInPerson.Visible = !chkAnonYes.Checked;

            // A height of 536 makes room for the contact rows; 455 crops the form just below the
            // anonymity row.
            if (!chkAnonYes.Checked)
            {
                this.Size = new Size(500, 536);
            }
            else
            {
                this.Size = new Size(500, 455);
            }
        }

        private void txtConName_TextChanged(object sender, EventArgs e)
        {
            // In Person can be chosen only once a name is present, and clearing the name also
            // unticks it.
            if (txtConName.TextLength > 0)
            {
                chkInPerson.Enabled = true;
            }
            else
            {
                chkInPerson.Enabled = false;
                chkInPerson.Checked = false;
            }
        }

        private void txtConEmail_TextChanged(object sender, EventArgs e)
        {
            // Email can be ticked as a contact method only while the address passes IsValidEmail.
            // An address that becomes invalid unticks the box.
            if (IsValidEmail(txtConEmail.Text))
            {
                chkEmail.Enabled = true;
            }
            else
            {
                chkEmail.Enabled = false;
                chkEmail.Checked = false;
            }
        }

        private void txtConPhone_TextChanged(object sender, EventArgs e)
        {
            // Phone and Text both depend on the same phone box being non-empty.
            if (IsValidPhoneNumber(txtConPhone.Text))
            {
                chkText.Enabled = true;
                chkPhone.Enabled = true;
            }
            else
            {
                chkText.Enabled = false;
                chkText.Checked = false;

                chkPhone.Enabled = false;
                chkPhone.Checked = false;
            }
        }

        private bool IsValidEmail(String txt)
        {
            if (String.IsNullOrEmpty(txt))
            {
                return false;
            }

            // IndexOf returns the first '@'. The address needs at least two characters before it
            // and one after it: "ab@c" (index 2, length 4) passes, while "a@bc" (index 1) fails.
            int index = txt.IndexOf("@");

            if (index == -1 || txt.Length <= 2)
            {
                return false;
            }

            if (index > 1 && index < txt.Length - 1)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Any non-empty text counts as valid here. Digits-only input comes from the control's
        /// numeric mask, and Text excludes prompts and literals.
        /// </summary>
        private bool IsValidPhoneNumber(String txt)
        {
            if (String.IsNullOrEmpty(txt))
            {
                return false;
            }

            return true;
        }

        private void pnlSendTo_MouseEnter(object sender, EventArgs e)
        {
            this.pnlSendTo.Focus();
        }

        private void pnlSendTo_MouseLeave(object sender, EventArgs e)
        {
            this.txtIssue.Focus();
        }

        private void contact_MouseEnter(object sender, EventArgs e)
        {
            this.pnlSendTo.Focus();
        }

        private void contact_MouseLeave(object sender, EventArgs e)
        {
            this.pnlSendTo.Focus();
        }

        private void txtConPhone_Enter(object sender, EventArgs e)
        {
            if (txtConPhone == null)
                return;
            // Deferred with BeginInvoke so it runs after the control's own focus handling has
            // placed the caret. The caret is then clamped to the end of the typed digits: with
            // "123" typed and a click at position 10, SelectionStart becomes 3.
            System.Windows.Forms.MethodInvoker method = delegate
            {
                int length = txtConPhone.SelectionStart;
                if (length > txtConPhone.Text.Length)
                    length = txtConPhone.Text.Length;
                txtConPhone.SelectionStart = length;
            };
            this.BeginInvoke(method);
        }

    }
}
