/*
 * Lists contacts as stacked SharpContactDisplay rows in a scrolling panel and lets the user tick
 * up to a set number of them. The constructor sorts the list, builds one row per contact with its
 * username in Tag, and sizes the window. That Tag is the key setImages, setSelectedContacts and
 * getUsers use to find rows. contact_checkChanged keeps chkCount in step with the ticks, enforces
 * maxCount, and enables Accept only while something is ticked. The Dispose override detaches that
 * handler from each row.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using ApplicationDataDLL;

namespace LanviRo
{
    public partial class frmConfideListUsers : DevComponents.DotNetBar.Office2007Form
    {
        /// <summary>
        /// Size of every row; rows are placed 81 pixels apart, 80 plus a 1-pixel gap.
        /// </summary>
        private Size sharpSize = new Size(434, 80);
        public delegate string delLanguageString(string str);

        public event delLanguageString LanguagePhrase;
        /// <summary>
        /// Number of ticked rows, kept by hand in the check handler and setSelectedContacts.
        /// </summary>
        private int chkCount = 0;
        /// <summary>
        /// Selection limit; the default of 1 makes the list single-choice, and 0 means no limit.
        /// </summary>
        private int maxCount = 1;

        public frmConfideListUsers(List<clsApplicationData.clsTaltetraSettings.clsSharpContact> users, string message)
        {
            InitializeComponent();
            lblDesc.Text = message;

            // Sorts the caller's own list in place, by name, or by username where name is empty.
            users.Sort(new sharpContactComparer());

            int disy = 0;
            foreach (clsApplicationData.clsTaltetraSettings.clsSharpContact sChat in users)
            {
                SharpContactDisplay sharpCtrl = new SharpContactDisplay();
                sharpCtrl.lblDesc.Text = sChat.desc;
                if (!string.IsNullOrEmpty(sChat.name))
                {
                    sharpCtrl.lblName.Text = sChat.name;
                }
                else
                {
                    sharpCtrl.lblName.Text = sChat.username;
                }


                sharpCtrl.Size = sharpSize;
                // The username is the lookup key for every later method, whatever text the row
                // shows.
                sharpCtrl.Tag = sChat.username;
                sharpCtrl.BorderStyle = BorderStyle.FixedSingle;
                // Unticked before the handler is attached below, so this does not change chkCount.
                sharpCtrl.setChecked(false);
                pnlSharpUsers.Controls.Add(sharpCtrl);
                sharpCtrl.Location = new System.Drawing.Point(0, disy);
                disy += sharpSize.Height + 1;

                sharpCtrl.checkChanged += contact_checkChanged;
                if (sChat.imgLocation != null && sChat.imgLocation != "")
                {
                    // Image.FromFile throws if the path is missing or not an image; the row is then
                    // shown without a picture.
                    try
                    {
                        sharpCtrl.lblImg.Image = clsUtils.scaleImageDownWtAspectRatio(System.Drawing.Image.FromFile(sChat.imgLocation), sharpCtrl.lblImg.Size);
                    }
                    catch (Exception)
                    {
                    }
                }

            }

            btnAccept.Enabled = false;
            // With five or more contacts the window shows four rows, the panel scrolls, and the
            // width leaves room for the scroll bar. lblDesc.Bottom is 44, so the height is 44 + 8
            // + 320 + 23 + 16 = 411.
            if (users.Count > 4)
            {
                pnlSharpUsers.AutoScroll = true;
                ClientSize = new Size(sharpSize.Width + 8 + SystemInformation.VerticalScrollBarWidth, lblDesc.Bottom + 8 + sharpSize.Height * 4 + btnAccept.Height + 8 * 2);
            }
            else
            {
                pnlSharpUsers.AutoScroll = false;
                // Fewer rows fit entirely: two contacts give disy 162 and a height of 44 + 8 + 162
                // + 23 + 16 = 253.
                ClientSize = new Size(sharpSize.Width + 8, lblDesc.Bottom + 8 + disy + BtnCancel.Height + 8 * 2);
            }
        }

        public void setImages(string imageData)
        {
            // The payload is expected to alternate username and base64 image, separated by \x01,
            // with the first field skipped: "x\x01ann\x01<b64>" gives ann's picture. A trailing
            // username with no image after it is skipped.
            string[] split = imageData.Split('\x01');
            for (int i = 1; i + 1 < split.Length; i = i + 2)
            {
                if (!String.IsNullOrEmpty(split[i]))
                {
                    foreach (Control ctrl in pnlSharpUsers.Controls)
                    {
                        if (ctrl.GetType() == typeof(SharpContactDisplay))
                        {
                            if ((string)((SharpContactDisplay)ctrl).Tag == split[i])
                            {
                                System.Drawing.Image img = clsUtils.ImageFromBase64Str(split[i + 1]);
                                ((SharpContactDisplay)ctrl).lblImg.Image = clsUtils.scaleImageDownWtAspectRatio(img, ((SharpContactDisplay)ctrl).lblImg.Size);
                                // Only the first row with a matching username gets the picture.
                                break;
                            }
                        }
                    }

                }


            }
        }

        private void frmConfideListUsers_Load(object sender, EventArgs e)
        {
            BtnCancel.Text = GetPhrase("Cancel");
            btnAccept.Text = GetPhrase("OK");
            Text = GetPhrase("Confide");
        }

        internal String GetPhrase(String p)
        {
            if (LanguagePhrase != null)
            {
                // If several handlers are attached, the last one's return value is used.
                return LanguagePhrase(p);
            }
            else
            {
                return p;
            }
        }

        private void contact_checkChanged(object sender, EventArgs e)
        {
            if (sender.GetType() == typeof(SharpContactDisplay))
            {
                SharpContactDisplay ctrl = (SharpContactDisplay)sender;
                if (ctrl.isChecked())
                {
                    chkCount = chkCount + 1;
                }
                else
                {
                    chkCount = chkCount - 1;
                }

                // Accept is enabled first and turned off again only when the count falls to zero.
                btnAccept.Enabled = true;

                // Over the limit, the row just changed is flipped back and the count undone. With
                // maxCount 1 and one row ticked, ticking a second gives 2, so that row is unticked
                // and the count returns to 1.
                if (maxCount != 0 && chkCount > maxCount)
                {
                    ctrl.setChecked(!ctrl.isChecked());
                    chkCount = chkCount - 1;
                }
                else
                {
                    if (chkCount == 0)
                    {
                        btnAccept.Enabled = false;
                    }
                }
            }
        }

        /// <summary>
        /// Rows already ticked are not checked again against a lower limit.
        /// </summary>
        public void setMaxSelection(int newCount)
        {
            maxCount = newCount;
        }

        public void setSelectedContacts(string selContacts)
        {
            foreach (object ctrlObj in pnlSharpUsers.Controls)
            {
                if (ctrlObj.GetType() == typeof(SharpContactDisplay))
                {
                    // A row counts as selected when its username appears anywhere within
                    // selContacts. Rows are only ticked here, never unticked, and a row that is
                    // already ticked is not counted twice.
                    if (selContacts.Contains((string)((SharpContactDisplay)ctrlObj).Tag))
                    {
                        if (!((SharpContactDisplay)ctrlObj).isChecked())
                        {
                            ((SharpContactDisplay)ctrlObj).setChecked(true);
                            chkCount = chkCount + 1;
                        }
                    }
                }
            }

            if (chkCount > 0)
            {
                btnAccept.Enabled = true;
            }
        }
        public string[] getUsers()
        {
            List<string> users = new List<string>();
            foreach (object ctrlObj in pnlSharpUsers.Controls)
            {
                if (ctrlObj.GetType() == typeof(SharpContactDisplay))
                {
                    if (((SharpContactDisplay)ctrlObj).isChecked())
                    {
                        // Usernames come back in row order, which is the sorted display order.
                        users.Add((string)((SharpContactDisplay)ctrlObj).Tag);
                    }
                }
            }

            return users.ToArray();
        }

        private class sharpContactComparer : IComparer<clsApplicationData.clsTaltetraSettings.clsSharpContact>
        {
            /// <summary>
            /// Compares display names, falling back to the username when the name is empty, using
            /// culture-sensitive string.Compare.
            /// </summary>
            public int Compare(clsApplicationData.clsTaltetraSettings.clsSharpContact x, clsApplicationData.clsTaltetraSettings.clsSharpContact y)
            {
                string xvalue = x.username;
                string yvalue = y.username;
                if (!string.IsNullOrEmpty(x.name))
                {
                    xvalue = x.name;
                }
                if (!string.IsNullOrEmpty(y.name))
                {
                    yvalue = y.name;
                }

                return string.Compare(xvalue, yvalue);
            }
        }
    }
}
