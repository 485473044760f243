/*
 * Collects a confidential report: the issue text, one or more recipients picked from contact
 * panels, and, unless the reporter stays anonymous, a name, email, phone and preferred ways to be
 * contacted. The caller configures the form before showing it: translation hook, location,
 * anonymity rule, contacts, then their images and the logo. Load translates the text and puts the
 * form into anonymous or named mode. Submit validates the input and sets DialogResult to OK. The
 * caller then reads the results through the getter methods. A validation failure swaps normPanel
 * for messagePanel in the same window instead of opening a dialog; the OK button swaps them back.
 */
using System;
using System.Collections.Generic;
using System.Security.AccessControl;
using System.Security.Cryptography;
using System.Security.Principal;
using System.Windows.Forms;
using DevComponents.DotNetBar.Controls;
using System.Text;
using System.Runtime.InteropServices;
using System.Drawing;
using System.Media;
using System.IO.Ports;
using DevComponents.DotNetBar;
using ApplicationDataDLL;

namespace LanviRo
{
    public partial class FrmReportConfide : DevComponents.DotNetBar.Office2007Form
    {
        /// <summary>
        /// Applied in Load only when not empty, otherwise the designer's CenterParent start
        /// position stands. Since Point.Empty is (0,0), a requested location of exactly (0,0) is
        /// treated as unset.
        /// </summary>
        public Point loc = Point.Empty;
        /// <summary>
        /// Read only in Load, so setDisableAnonymousReporting must be called before the form is
        /// shown to have any effect.
        /// </summary>
        bool disableAnonymousReporting = false;
        /// <summary>
        /// Translation hook: getPhrase passes each English phrase through it and falls back to the
        /// phrase itself when no handler is attached.
        /// </summary>
        public delegate string delLanguageString(string str);
        public event delLanguageString LanguagePhrase;
        /// <summary>
        /// Running total that con_checkChanged adjusts as contact panels toggle; btnSubmit_Click
        /// counts checked panels itself.
        /// </summary>
        private int chkCount = 0;
        /// <summary>
        /// Every contact panel gets this size. With a 1 px gap, panels land at y = 1, 82, 163 and
        /// so on.
        /// </summary>
        private Size sharpSize = new Size(434, 80);

        public FrmReportConfide()
        {
            InitializeComponent();
            // Attached here rather than in the designer and detached again in
            // FrmReportConfide_FormClosing.
            this.pnlSendTo.MouseEnter += new System.EventHandler(this.pnlSendTo_MouseEnter);
        }

        private void FrmReportConfide_FormClosing(Object sender, FormClosingEventArgs e)
        {
            this.pnlSendTo.MouseEnter -= new System.EventHandler(this.pnlSendTo_MouseEnter);
            // The cast in this loop requires every control in pnlSendTo to be a
            // SharpContactDisplay, otherwise InvalidCastException is thrown; getSendTo and
            // btnSubmit_Click rely on the same rule.
            foreach (SharpContactDisplay sh in pnlSendTo.Controls)
            {
                sh.MouseEnter -= new System.EventHandler(this.contact_MouseEnter);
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

            // All contact-preference boxes start disabled; the TextChanged handlers enable each
            // one once its matching field holds a usable value.
            chkEmail.Enabled = false;
            chkPhone.Enabled = false;
            chkText.Enabled = false;
            chkInPerson.Enabled = false;

            // Named-only mode hides the anonymity choice. chkAnonYes is already unchecked from the
            // designer, so no CheckedChanged fires and the contact fields keep their designer
            // visibility.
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
                // Changing chkAnonYes from its designer default of unchecked raises
                // CheckedChanged, so chkAnonYes_Click hides the contact fields and shrinks the
                // form to 500x455.
                chkAnonYes.Checked = true;
            }
            
            if (!this.loc.IsEmpty)
            {
                this.Location = loc;
            }
        }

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

        /// <summary>
        /// Reading Handle forces the window to be created if it does not exist yet.
        /// </summary>
        public System.IntPtr getHandle()
        {
            return this.Handle;
        }

        public void setDisableAnonymousReporting(bool val)
        {
            disableAnonymousReporting = val;
        }        

        public void setSchoolLogo(Image img)
        {
            // Scaled against the label's fixed 107x102 designer box.
            lblSchoolLogo.Image = clsUtils.scaleImageDownWtAspectRatio(img, lblSchoolLogo.Size);
        }

        public void setImages(string imageData)
        {
            if (imageData == null)
            {
                return;
            }
            // Element 0 is skipped; after it the elements are read as pairs of (username, image
            // string). For example "x\x01alice\x01A\x01bob\x01B" splits into 5 parts, giving i=1
            // for (alice, A) and i=3 for (bob, B). An unpaired trailing element is ignored by the
            // i + 1 < Length test.
            string[] imgs = imageData.Split('\x01');
            Image img;
            for (int i = 1; i + 1 < imgs.Length; i += 2)
            {                
                if (!string.IsNullOrEmpty(imgs[i]))
                {
                    foreach (Control cont in pnlSendTo.Controls)
                    {                        
                        // Matches on the Tag that setSharpContacts stores, so this must run after
                        // setSharpContacts. The break means that with duplicate usernames only the
                        // first panel gets the image.
                        if (cont.GetType() == typeof(SharpContactDisplay) && (string)((SharpContactDisplay)cont).Tag == imgs[i])
                        {                                                        
                            img = clsUtils.ImageFromBase64Str(imgs[i + 1]);
                            ((SharpContactDisplay)cont).lblImg.Image = clsUtils.scaleImageDownWtAspectRatio(img, ((SharpContactDisplay)cont).lblImg.Size);
                            break;
                        }
                    }                    
                }
            }
        }

        public void setSharpContacts(List<clsApplicationData.clsTaltetraSettings.clsSharpContact> contacts)
        {
            // Also removes the designer's placeholder sharpContactDisplay1 before the real
            // contacts are added.
            pnlSendTo.Controls.Clear();
            int yPos = 1;
            // With exactly one contact, its panel keeps SharpContactDisplay's own default check
            // state; with several, each panel starts unchecked. An empty list leaves no panels, so
            // Submit always stops at the minimum-recipient message.
            bool onlyOnePanel = contacts.Count == 1;
            SharpContactDisplay pnl;
            foreach (clsApplicationData.clsTaltetraSettings.clsSharpContact contact in contacts)
            {
                pnl = new SharpContactDisplay();
                pnl.lblDesc.Text = contact.desc;
                // Falls back to the username when no display name is set.
                pnl.lblName.Text = string.IsNullOrEmpty(contact.name) ? contact.username: contact.name;
                pnl.Size = sharpSize;
                // The username in Tag is the identifier that getSendTo returns and setImages
                // matches on.
                pnl.Tag = contact.username;
                pnl.BorderStyle = BorderStyle.FixedSingle;
                if (!onlyOnePanel)
                {
                    pnl.setChecked(false);
                }
                pnlSendTo.Controls.Add(pnl);
                // Positioned below the previous panel: height 80 plus 1 gives 81 per row.
                pnl.Location = new Point(1, yPos);
                yPos += pnl.Height + 1;
                pnl.checkChanged += new EventHandler(this.con_checkChanged);
                pnl.MouseEnter += new System.EventHandler(this.contact_MouseEnter);
            }
        }

        private void con_checkChanged(object sender, System.EventArgs e)
        {
            // Exact type comparison, so a subclass of SharpContactDisplay would be ignored.
            if (sender.GetType() == typeof(SharpContactDisplay))
            {
                SharpContactDisplay sharp = (SharpContactDisplay)sender;
                if (sharp.isChecked())
                {
                    chkCount++;
                }
                else
                {
                    chkCount--;
                }                
            }
        }

        public string getIssue()
        {
            return txtIssue.Text;            
        }

        /// <summary>
        /// Joins the Tags of checked panels, in panel order, with commas and no spaces. With alice
        /// and carol checked the result is "alice,carol"; with none checked it is empty.
        /// </summary>
        public string getSendTo()
        {
            StringBuilder sb = new StringBuilder();
            foreach (SharpContactDisplay sharpDisp in pnlSendTo.Controls)
            {
                if (sharpDisp.isChecked())
                {
                    if (sb.Length > 0)
                    {
                        sb.Append(",");
                    }
                    sb.Append((string)sharpDisp.Tag);
                }
            }
            return sb.ToString();
        }

        public bool IsAnonymous()
        {
            return chkAnonYes.Checked;
        }

        /// <summary>
        /// Returns an empty string for anonymous reports. Otherwise it builds Name, Email and Phone
        /// lines ended with CRLF, writing a translated "&lt;blank&gt;" marker for empty fields.
        /// </summary>
        public string getContactDetails()
        {
            if (chkAnonYes.Checked)
            {
                return "";
            }
            StringBuilder sb = new StringBuilder();
            sb.Append(getPhrase("Name"));
            sb.Append(": ");
            if (!string.IsNullOrEmpty(txtConName.Text))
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
            if (!string.IsNullOrEmpty(txtConEmail.Text))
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
            if (!string.IsNullOrEmpty(txtConPhone.Text))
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
            // Each chosen method is followed by ", ", so email plus phone gives "To be contacted:
            // email, phone, " with no closing CRLF.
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

        /// <summary>
        /// Checks run in a fixed order and stop at the first failure: at least one recipient, an
        /// issue of 5 or more characters, then, for named reports only, a name of 3 or more
        /// characters, the email and the phone.
        /// </summary>
        private void btnSubmit_Click(object sender, EventArgs e)
        {
            int checkCount = 0;
            foreach (SharpContactDisplay sharpContact in pnlSendTo.Controls)
            {
                if (sharpContact.isChecked())
                {
                    checkCount++;
                }
            }
            if (checkCount == 0)
            {
                ShowMessage(getPhrase("You must send your Report to a minimum of 1 user"));
                return;
            }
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
                // Email is validated only when it is wanted or has been typed, so a blank email is
                // accepted when chkEmail is unchecked.
                if (chkEmail.Checked || !string.IsNullOrEmpty(txtConEmail.Text))
                {
                    if (!IsValidEmail(txtConEmail.Text))
                    {
                        ShowMessage(getPhrase("Please enter a valid contact email address"));
                        return;
                    }
                }
                // IsValidPhoneNumber only rejects an empty value; txtConPhone's mask limits what
                // can be typed.
                if (chkPhone.Checked || chkText.Checked || !string.IsNullOrEmpty(txtConPhone.Text))
                {
                    if (!IsValidPhoneNumber(txtConPhone.Text))
                    {
                        ShowMessage(getPhrase("Please enter a numeric phone number"));
                        return;
                    }
                }
            }
            
            // Setting DialogResult closes a form shown with ShowDialog; btnCancel returns Cancel
            // through its designer DialogResult.
            DialogResult = System.Windows.Forms.DialogResult.OK;
        }

        private void ShowMessage(string txt)
        {
            // Both panels fill the whole client area, so hiding normPanel leaves only the message
            // and its OK button visible.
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
        /// Wired to CheckedChanged, so it also runs when Load sets Checked in code. Clearing the
        /// three fields raises their TextChanged handlers; the name handler disables and unchecks
        /// chkInPerson, which is not reset below.
        /// </summary>
        private void chkAnonYes_Click(object sender, EventArgs e)
        {
            if (chkAnonYes.Checked)
            {
                txtConEmail.Text = "";
                txtConName.Text = "";
                txtConPhone.Text = "";
            }            
            // Email, phone and text are reset in both directions. After switching to named mode
            // they stay disabled until the fields are edited.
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
            if (!chkAnonYes.Checked)
            {
                // Taller in named mode to make room for the contact rows: 536 against 455 px.
                this.Size = new Size(500, 536);
            }
            else
            {
                this.Size = new Size(500, 455);
            }
        }

        private void txtConName_TextChanged(object sender, EventArgs e)
        {
            // Contact in person needs only some name, since length is checked later in
            // btnSubmit_Click.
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
            if (IsValidEmail(txtConEmail.Text))
            {
                chkEmail.Enabled = true;
            }
            else
            {
                chkEmail.Enabled = false;
                // Unchecking as well as disabling keeps getContactDetails from listing a method
                // whose field no longer qualifies.
                chkEmail.Checked = false;
            }
        }

        private void txtConPhone_TextChanged(object sender, EventArgs e)
        {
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

        /// <summary>
        /// Only the first '@' is examined. It needs at least two characters before it and at least
        /// one after it. "ab@c" passes (firstAt 2 &lt; 3), while "a@bc" (firstAt 1) and "abc@"
        /// (firstAt 3, the last index) fail; the Length &gt; 2 test is already implied by the other
        /// two.
        /// </summary>
        private bool IsValidEmail(string txt)
        {
            if (string.IsNullOrEmpty(txt))
            {
                return false;
            }
            else
            {
                int firstAt = txt.IndexOf("@");
                if (firstAt != -1)
                {
                    if (txt.Length > 2 && firstAt > 1 && firstAt < txt.Length - 1)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        private bool IsValidPhoneNumber(string txt)
        {
            if (string.IsNullOrEmpty(txt))
            {
                return false;
            }
            return true;
        }

        private void pnlSendTo_MouseEnter(object sender, EventArgs e)
        {
            // Puts focus on the scrollable recipient list, taking it from the issue box, when the
            // pointer moves over it.
            pnlSendTo.Focus();
        }

        private void pnlSendTo_MouseLeave(object sender, EventArgs e)
        {
            // Returns focus to the issue box.
            txtIssue.Focus();
        }

        private void contact_MouseEnter(object sender, EventArgs e)
        {
            // Handles MouseEnter on each contact panel the same way as the list itself, keeping
            // focus on pnlSendTo.
            pnlSendTo.Focus();
        }

        private void contact_MouseLeave(object sender, EventArgs e)
        {
            pnlSendTo.Focus();
        }

        private void txtConPhone_Enter(object sender, EventArgs e)
        {            
            if (txtConPhone != null)
            {
                // Deferred with BeginInvoke so that it runs after the focus change has finished.
                // It then clamps the caret to the end of the entered digits: with "123" entered
                // and a click at position 10, the caret moves to 3.
                this.BeginInvoke(new MethodInvoker(() =>
                {
                    int selStart = txtConPhone.SelectionStart;
                    if (selStart > this.txtConPhone.Text.Length)
                    {
                        selStart = this.txtConPhone.Text.Length;
                    }
                    txtConPhone.SelectionStart = selStart;
                }));
            }
        }
    }
}
