/*
 * Shows a dialog that lists the attachments held by an exam mass store, filtered to one attachment
 * type, and lets the user pick one, import a new file or delete one. The constructor queues a
 * background fetch of an id-to-summary dictionary. PopulateFromList then builds one ListViewItem
 * per id, each with an hourglass image keyed by the id's decimal string, and later swaps in
 * thumbnails for the items that intersect the visible area. The maps attItems, DctImages and
 * requestedImgs are keyed by the same uint that each ListViewItem carries in its Tag. Methods run
 * on pool threads re-post themselves to the UI thread before touching controls.
 */
using examdata.client.examProperties;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Threading;
using LanviRo;
using examdata.client.examProperties.answers;
using DevComponents.DotNetBar.Controls;
using clientstores;
using ClientExam;
using MessageBoxEx = DevComponents.DotNetBar.MessageBoxEx;

namespace examlib.UserControls
{
    /// <summary>
    /// Edit Attachment Form
    /// </summary>
    public partial class EditAttachSelectDialog : DevComponents.DotNetBar.Office2007Form
    {
        /// <summary>
        /// Attachment Types filter string, correspond with the AttachTypes Enum
        /// </summary>
        const string imageFilter = "Images|*.jpg;*.jpeg;*.gif;*.png;*.bmp;*.tga;*.tif;*.tiff";
        /// <summary>
        /// New question for server use or have to copy file to questions sub directory so can display question images
        /// </summary>
        stores.IExamMassStore massStore;
        
        /// <summary>
        /// parent form for invoking
        /// </summary>
        System.Windows.Forms.Control _ctrlParent;
        /// <summary>
        /// delegate for the updateItemPanelWithNewItem method, for threaded operation
        /// </summary>
        /// <param name="it"></param>
        delegate void DELupdateItemPanelWithNewItem(AttachmentItem it);



        /// <summary>
        /// Cast to int, this selects which summaries the file store returns; IMAGE and FILE also
        /// choose the open-file filter in btnImport_Click.
        /// </summary>
        AttachmentType _DialogType = AttachmentType.ANY;

        /// <summary>
        /// Ids from the last summary fetch plus imported ids; GetIndexes only requests thumbnails
        /// for ids found here, and deletion removes them.
        /// </summary>
        List<uint> DctImages = new List<uint>();
        /// <summary>
        /// Maps each listed id to its item; selectItem and deleteSelectedItem index it directly
        /// with a ListViewItem's Tag, so every listed item needs an entry here or the indexer
        /// throws KeyNotFoundException.
        /// </summary>
        Dictionary<uint, AttachmentItem> attItems = new Dictionary<uint, AttachmentItem>();
        /// <summary>
        /// Guards the rebuild in PopulateFromList; oLockRequestThumbs serialises RequestThumbnails
        /// calls from several pool threads, and oUpdateImagesOfIdsLockMe wraps the image
        /// replacement loop.
        /// </summary>
        object oLockUI = new object();
        /// <summary>
        /// Ids already sent to GetThumbnails, so scrolling does not ask again; cleared on each
        /// fresh summary fetch and trimmed on delete.
        /// </summary>
        List<uint> requestedImgs = new List<uint>();
        object oLockRequestThumbs = new object();
        object oUpdateImagesOfIdsLockMe = new object();
        /// <summary>
        /// Edit Attachment Form
        /// </summary>
        /// <param name="p_massStore">as an IExamMassStore to allow temporary use</param>
        /// <param name="DialogType">The attachment type to return to the user</param>
        public EditAttachSelectDialog(System.Windows.Forms.Control ctrlParent, stores.IExamMassStore p_massStore, AttachmentType DialogType)
        {
            // Stored first because getSummaryListAndDisplay, called at the end, checks
            // _ctrlParent.InvokeRequired.
            _ctrlParent = ctrlParent;
            massStore = p_massStore;
            this._DialogType = DialogType;
            // Must precede the text assignments below, since the buttons are created inside
            // InitializeComponent.
            this.InitializeComponent();
            this.Text = "Taltetra - " + ClientShell.getLanguagePhrase("Add / Import Attachment");
            this.Icon = ClientExam.Properties.Resources.taltetraIcon;
            btnAdd.Text = ClientShell.getLanguagePhrase("Add");
            btnCancel.Text = ClientShell.getLanguagePhrase("Cancel");
            btnImport.Text = ClientShell.getLanguagePhrase("Import");
            btnDelete.Text = ClientShell.getLanguagePhrase("Delete");

            // The designer code wires Scroll, SizeChanged and other list events but not
            // MouseWheel, so it is hooked here to refresh thumbnails.
            this.itemPanel1.MouseWheel += new MouseEventHandler(itemPanel1_MouseWheel);
            // A plain object rather than a uint means nothing is preselected, because
            // PopulateFromList only selects when idToShow is a uint equal to a key.
            getSummaryListAndDisplay(new object()); //getting summary list on background thread
        }

        #region Displaying the images from the qust summary
        /// <summary>
        /// Gets the summary of all the attachment items in the server and then updates the itempanel
        /// </summary>
        /// <param name="idToShow">Which guid to focus on</param>
        private void getSummaryListAndDisplay(object idToShow)
        {
            // Called off the UI thread, the method re-posts itself through the parent with
            // BeginInvoke and returns at once; the clearing below touches controls.
            if (_ctrlParent.InvokeRequired)
            {
                _ctrlParent.BeginInvoke(new Action<object>(getSummaryListAndDisplay), new object[] { idToShow });
                return;
            }   
            this.itemPanel1.Items.Clear();
            this.attItems.Clear();
        
                // A fresh 80x60 image list on every fetch drops all old thumbnails; images in it
                // are keyed by the id as a string.
                this.itemPanel1.LargeImageList = new ImageList();
                this.itemPanel1.LargeImageList.ImageSize = new System.Drawing.Size(80, 60);
                // The store query runs on a pool thread so the constructor returns without waiting
                // for it.
                ThreadPool.QueueUserWorkItem(new WaitCallback(ThreadedgetAttachmentList), idToShow);
            
        }

        /// <summary>
        /// Starts a server and gets the list of attachment items from the server
        /// </summary>
        /// <param name="idToShow">Which guid to focus on</param>
        private void ThreadedgetAttachmentList(object idToShow)
        {
            // Runs on a pool thread; the summary maps each attachment id to a summary XML string
            // for the requested type.
            stores.IFileStore fileStore = massStore.getFileStore();
            Dictionary<uint, string> itemsummary = fileStore.GetSummaryXMLOfType((int)this._DialogType);


            // Resetting both lists here makes every freshly listed id eligible for a thumbnail
            // request again.
            DctImages.Clear();
            this.requestedImgs.Clear();
            foreach (uint id in itemsummary.Keys)
            {
                DctImages.Add(id);
            }
            // PopulateFromList marshals itself to the UI thread, so calling it from this pool
            // thread is expected.
            PopulateFromList(idToShow, itemsummary);
        }


        /// <summary>
        /// Populate the itempanel from the summary
        /// </summary>
        /// <param name="itemsummary">The summary string of each attachment item</param>
        /// <param name="idToShow">Which guid to focus on</param>
        delegate void delPopulateFromList(object idToShow, Dictionary<uint, string> itemsummary);
        private void PopulateFromList(object idToShow, Dictionary<uint, string> itemsummary)
        {
            // Reached first from a pool thread; BeginInvoke queues the same call with both
            // arguments on the UI thread.
            if (_ctrlParent.InvokeRequired)
            {
                _ctrlParent.BeginInvoke(new delPopulateFromList(PopulateFromList), new object[] { idToShow, itemsummary });
                return;
            }

            // Everything below runs on the UI thread while holding the lock, so two overlapping
            // rebuilds do not interleave.
            lock (oLockUI)
            {
                List<uint> visibleItems = new List<uint>();
                this.Enabled = true;
                // With Sorting set to Ascending, the ListView orders items by their Text, the file
                // name, as each one is added below.
                this.itemPanel1.Sorting = SortOrder.Ascending;
                this.itemPanel1.Sort();
                foreach (KeyValuePair<uint, string> kvp in itemsummary)
                {
                    string RetrievedID = string.Format("{0}", kvp.Key);
                    // Hourglass placeholder under the id key; UpdateImagesOfIds later replaces the
                    // image stored under this same key.
                    itemPanel1.LargeImageList.Images.Add(RetrievedID, ClientExam.Properties.Resources.Hourglass);
                    // The dictionary key is written over whatever id the parsed summary carries,
                    // so the item, Tag and image key all agree.
                    AttachmentItem item = AnswerUtils.populateAttachmentItemFromSummaryXML(kvp.Value);
                    item.SetID(kvp.Key);
                    utils.Log.LogMessage("exam.client.filestore", utils.LogLevel.Backend, "dialog attach loaded id=" + kvp.Key + "itemid=" + item.GetID());
                    // Dictionary.Add throws on an existing key, so any earlier entry for this id
                    // is removed first.
                    if (attItems.ContainsKey(kvp.Key))
                        attItems.Remove(kvp.Key);


                    attItems.Add(kvp.Key, item);
                    // The second argument is the image key, linking this row to the image added
                    // just above.
                    ListViewItem lvi = new ListViewItem(item.FileName, RetrievedID);
                    // Tag holds the id as a boxed uint; every later (uint)lvi.Tag cast depends on
                    // this type.
                    lvi.Tag = kvp.Key;
                    // For example, idToShow = (uint)7 selects the row whose key is 7; any non-uint
                    // argument selects nothing.
                    if (idToShow is uint && kvp.Key == (uint)idToShow)
                        lvi.Selected = true;
                    itemPanel1.Items.Add(lvi);
                }

                // Done in a second pass, after every item is added and sorted, so the bounds
                // reflect final positions.
                foreach (ListViewItem lvi in this.itemPanel1.Items)
                {
                    // Get the bounding rectangle for the thumbnail portion of the ListViewItem.
                    System.Drawing.Rectangle thumbnailRect = lvi.GetBounds(ItemBoundsPortion.Icon);
                    // An item counts as visible when its icon rectangle overlaps the panel's
                    // client area, even partly.
                    if (thumbnailRect.IntersectsWith(this.itemPanel1.ClientRectangle))
                    {
                        visibleItems.Add((uint)lvi.Tag);
                    }
                }

                this.itemPanel1.Select();

                // Only on-screen items get thumbnails now; the rest are requested by
                // CheckAndUpdateThumbs on scroll, wheel or resize.
                if (visibleItems.Count > 0)
                    ThreadPool.QueueUserWorkItem(new WaitCallback(RequestThumbnails), visibleItems);
            }
        }


        /// <summary>
        /// Sends a message to the server to request thumbnails for the attachmentItems specified
        /// </summary>
        /// <param name="ouiIDs">The GUIDs of the attachment items to get thumbs for</param>
        private void RequestThumbnails(object ouiIDs)
        {
            // The passed list is trimmed in place; the index only advances when nothing was
            // removed, so the element shifted into slot i is checked too. For example [3,5,8] with
            // 5 already requested becomes [3,8].
            lock (oLockRequestThumbs)
            {
                List<uint> iDs = (List<uint>)ouiIDs;
                // removes any images that we have already asked for.
                for (int i = 0; i < iDs.Count; )
                    if (requestedImgs.Contains(iDs[i]))
                    {
                        iDs.RemoveAt(i);
                    }
                    else
                    {
                        i++;
                    }
                if (iDs.Count > 0)
                {
                    uint[] ids = iDs.ToArray();
                    // Ids are marked before the store call, so an id whose request returns nothing
                    // is not retried until the next summary fetch or its deletion.
                    requestedImgs.AddRange(ids); // marks these IDS as asked

                    // UpdateImagesOfIds pairs ids[i] with imageList[i], so the order of the
                    // returned images must match the order of the ids.
                    List<Image> imageList = massStore.getFileStore().GetThumbnails(ids);

                    if (imageList.Count > 0)
                    {
                        UpdateImagesOfIds(ids, imageList);
                        Thread.Sleep(10);
                    }
                }

            }
        }
        delegate void delUpdateImagesOfIds(uint[] ids, List<Image> imageList);
        /// <summary>
        /// Updates the images in the large image list for the items specified.
        /// </summary>
        /// <param name="ids">The GUIDs of the attachment items to update the thumbnails for</param>
        private void UpdateImagesOfIds(uint[] ids, List<Image> imageList)
        {
            // Called from the request thread; BeginInvoke queues the update on the UI thread
            // without waiting.
            if (_ctrlParent.InvokeRequired)
            {
                _ctrlParent.BeginInvoke(new delUpdateImagesOfIds(UpdateImagesOfIds), new object[] { ids, imageList });
                return;
            }

            lock (oUpdateImagesOfIdsLockMe)
            {
                // For each id the image under its key is added, or removed and re-added so lookups
                // by that key find the new thumbnail instead of the hourglass.
                for (int i = 0; i < ids.Length; i++)
                    if (!itemPanel1.LargeImageList.Images.ContainsKey(ids[i] + ""))
                        itemPanel1.LargeImageList.Images.Add(ids[i] + "", imageList[i]);
                    else
                    {
                        itemPanel1.LargeImageList.Images.RemoveByKey(ids[i] + "");
                        itemPanel1.LargeImageList.Images.Add(ids[i] + "", imageList[i]);
                    }
                // Forces a repaint so the new thumbnails show without further interaction.
                this.Invalidate();
            }
        }
        #endregion

        #region UI button events Add/Import/Cancel
        /// <summary>
        /// Add the selected item to the questions.
        /// This is equivalent to pressing the add button.  The effect of this is to set the 
        /// dialog result to the "OK" result and close the dialog.
        /// </summary>
        private void btnAdd_Click(object sender, EventArgs e)
        {
            this.TriggerAdd();
        }
        /// <summary>
        /// Add the selected item to the questions.
        /// This is equivalent to pressing the add button.  The effect of this is to set the 
        /// dialog result to the "OK" result and close the dialog.
        /// </summary>
        private void TriggerAdd()
        {
            // uint.MaxValue from FileID means no selection; DialogResult.None leaves the modal
            // dialog open, while OK closes it.
            if (this.FileID != uint.MaxValue)
                this.DialogResult = DialogResult.OK;
            else
                this.DialogResult = DialogResult.None;
        }

        /// <summary>
        /// Cancel closing the dialog box
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnCancel_Click(object sender, EventArgs e)
        {
            // Import is disabled only while an upload runs (set in btnImport_Click, restored in
            // updateItemPanelWithNewItem), so Cancel then stops the upload and keeps the dialog
            // open.
            if (this.btnImport.Enabled)
                this.DialogResult = DialogResult.Cancel;
            else
            {
                // The cancellation runs on a pool thread because it stops the file transfer
                // server.
                ThreadPool.QueueUserWorkItem(new WaitCallback(CancelUploadThreaded));
            }
        }




        /// <summary>
        /// Edit Attach Form 
        /// </summary>
        delegate void delEmpty();
        void CancelUpload()
        {
            // Uses the form's own InvokeRequired and a blocking Invoke, so the cancelling pool
            // thread waits for the UI reset.
            if (this.InvokeRequired)
            {
                this.Invoke(new delEmpty(CancelUpload));
                return;
            }

            // Clears the bar; passing null to updateItemPanelWithNewItem restores the layout and
            // buttons without adding an item.
            this.uploadProgress.Value = 0;
            updateItemPanelWithNewItem(null);
        }
        /// <summary>
        /// Set by cancellation and cleared when each upload starts; ThreadedAddFile reads it after
        /// addFile to decide whether to list the new item.
        /// </summary>
        bool cancelled = false;
        /// <summary>
        /// Edit Attach 
        /// </summary>
        /// <param name="obj"></param>
        void CancelUploadThreaded(object obj)
        {
            // Set before cancelling so that when the blocking addFile in ThreadedAddFile returns,
            // the result is not listed.
            cancelled = true;
            ((ClientFileStore)((clientstores.ClientExamMassStore)massStore).getFileStore()).CancelAddFile();
            // Stops and clears the shell's transfer server; ThreadedAddFile re-reads m_FileSvr and
            // skips unhooking when it is null.
            var shell = ((clientstores.ClientExamMassStore)massStore).ClientShell;
            var svr = shell != null ? shell.m_FileSvr : null;
            if (svr != null)
            {
                svr.Stop();
                shell.m_FileSvr = null;
            }
            CancelUpload();
        }


        /// <summary>
        /// Gets the Attachment ID if an attachment has been selected, if not the ID will be Maxuint
        /// <remarks>If no attachment has been selected then this method will return the maximum uint</remarks>
        /// </summary>
        public uint FileID
        {
            get
            {
                // At most one row is selected since MultiSelect is false; its Tag is the
                // attachment id.
                if (this.itemPanel1.SelectedItems.Count > 0)
                    return (uint)itemPanel1.SelectedItems[0].Tag;
                else
                    return uint.MaxValue;
            }
        }
        /// <summary>
        /// Opens File Dialog to let user select files to input into the system
        /// </summary>
        private void btnImport_Click(object sender, EventArgs e)
        {
            // The loop repeats only when the user agrees to pick another file after the size limit
            // is exceeded.
            bool repetition = true;
            while (repetition)
            {
                repetition = false;
                string filename = null;
                // Default filter, kept for any dialog type other than FILE and IMAGE.
                string filter = "*.*|*.*";

                switch (_DialogType)
                {
                    case AttachmentType.FILE:
                        filter = "All Files(*.*)|*.*";
                        break;
                    case AttachmentType.IMAGE:
                        filter = imageFilter;
                        break;
                }
                utils.Log.LogMessage("exam.client.attach", utils.LogLevel.UI, "opening fileDialog");

                // With a client shell, the file picker runs through Impersonate with "User_Open"
                // and the filter, and its result is cast to a path string; otherwise a plain
                // OpenFileDialog is shown.
                if (((clientstores.ClientExamMassStore)massStore).ClientShell != null)
                {
                    filename = (string)((clientstores.ClientExamMassStore)massStore).ClientShell.Impersonate("User_Open", filter);
                }
                else
                {

                    OpenFileDialog openFileDialog = new OpenFileDialog();
                    openFileDialog.Filter = filter;
                    if (openFileDialog.ShowDialog(this) == DialogResult.OK)
                        filename = openFileDialog.FileName;
                }
                if (!String.IsNullOrEmpty(filename))
                {
                    utils.Log.LogMessage("exam.client.attach", utils.LogLevel.UI, "got fileDialog selected");
                    long filesize = examdata.StaticValues.MaxFileSize;
                    // File access runs under impersonation, which the finally block undoes even
                    // when reading the length fails.
                    var iid = ClientShell.imperosonateIfneeded();
                    try
                    {
                        utils.Log.LogMessage("exam.client.attach", utils.LogLevel.Backend, "checking filelength");
                        filesize = new FileInfo(filename).Length;
                    }
                    catch (Exception ex)
                    {
                        utils.Log.LogMessage("exam.client.attach", utils.LogLevel.Warning, "attach dialog - Error reading length File={0} ex={1}", filename, ex.ToString());
                        MessageBoxEx.Show(ClientShell.getLanguagePhrase("Error reading in file") + ". " + ClientShell.getLanguagePhrase("If its a network location please copy the file to your desktop and try again"), ClientShell.getLanguagePhrase("Error reading in file"));
                        // Returns instead of looping, so the user must press Import again.
                        return;// quit out and retry
                    }
                    finally
                    {
                        ClientShell.unimperosonateIfneeded(iid);
                    }

                    utils.Log.LogMessage("exam.client.attach", utils.LogLevel.Backend, "thread off to read in file={0}", filename);

                    // The comparison is strict, so a file exactly at the limit is refused.
                    if (filesize < examdata.StaticValues.MaxFileSize)
                    {
                        // Disables buttons to prevent changes to database while processing answers
                        this.btnImport.Enabled = false;
                        this.btnDelete.Enabled = false;
                        this.btnAdd.Enabled = false;
                        // Controls are anchored to the top while ClientSize grows, so the form
                        // extends downward without moving them. With designer positions, 392 + 36
                        // + 8 gives a client height of 436, revealing the progress bar at y 398.
                        removeBottomAnchor();
                        this.ClientSize = new System.Drawing.Size(this.ClientSize.Width, btnImport.Bottom + uploadProgress.Height +8);
                        addBottomAnchor();
                        this.uploadProgress.Value = 0;
                        this.uploadProgress.Visible = true;


                        // Cleared before the worker starts so a cancel from an earlier upload does
                        // not suppress this one.
                        cancelled = false;
                        // The duplicate check, read and store call run on a pool thread, keeping
                        // the form responsive for Cancel.
                        ThreadPool.QueueUserWorkItem(new WaitCallback(checkDupAndAddFile), filename);
                        return;
                    }
                    else
                    {
                        // The {0} placeholder is filled below with the limit converted to
                        // megabytes.
                        string message = ClientShell.getLanguagePhrase("The File You selected is over the individual file size limit,")
                            + " ({0}Mb)"
                            + ClientShell.getLanguagePhrase("please pick a smaller file")
                            + "\r\n" + ClientShell.getLanguagePhrase("Would you like to pick another file?");
                        message = string.Format(message, LanviRo.clsUtils.ConvertBytestoMB(examdata.StaticValues.MaxFileSize));
                        if (MessageBoxEx.Show(this, message,
                            ClientShell.getLanguagePhrase("Size Limit Exceded"), MessageBoxButtons.YesNo) == DialogResult.Yes)
                        {
                            // Yes sets the flag so the while loop opens the file picker again.
                            repetition = true;
                        }
                    }
                }
            }

        }

        /// <summary>
        /// Edit Attach Form
        /// </summary>
        private void removeBottomAnchor()
        {
            // Anchoring every control to the top keeps them in place while ClientSize changes
            // below them.
            this.itemPanel1.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
                | AnchorStyles.Right)));
            this.lblImageInfo.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
                | AnchorStyles.Right)));
            this.uploadProgress.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
                | AnchorStyles.Right)));

            this.btnImport.Anchor = ((AnchorStyles)((AnchorStyles.Top | AnchorStyles.Left)));
            this.btnDelete.Anchor = ((AnchorStyles)((AnchorStyles.Top | AnchorStyles.Left)));
            this.btnAdd.Anchor = ((AnchorStyles)((AnchorStyles.Top | AnchorStyles.Right)));
            this.btnCancel.Anchor = ((AnchorStyles)((AnchorStyles.Top | AnchorStyles.Right)));
        }

        /// <summary>
        /// Edit Attach form
        /// </summary>
        private void addBottomAnchor()
        {
            // Restores the designer anchors: the list stretches on all sides and the bottom row
            // follows the bottom edge.
            this.itemPanel1.Anchor = ((AnchorStyles)((((AnchorStyles.Top | AnchorStyles.Bottom)
                        | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.lblImageInfo.Anchor = ((AnchorStyles)(((AnchorStyles.Bottom | AnchorStyles.Left)
                       | AnchorStyles.Right)));
            this.uploadProgress.Anchor = ((AnchorStyles)(((AnchorStyles.Bottom | AnchorStyles.Left)
                        | AnchorStyles.Right)));

            this.btnImport.Anchor = ((AnchorStyles)((AnchorStyles.Bottom | AnchorStyles.Left)));
            this.btnDelete.Anchor = ((AnchorStyles)((AnchorStyles.Bottom | AnchorStyles.Left)));
            this.btnAdd.Anchor = ((AnchorStyles)((AnchorStyles.Bottom | AnchorStyles.Right)));
            this.btnCancel.Anchor = ((AnchorStyles)((AnchorStyles.Bottom | AnchorStyles.Right)));
        }

        /// <summary>
        /// Edit Attach 
        /// </summary>
        /// <param name="obj"></param>
        private void checkDupAndAddFile(object obj)
        {
            // Loops until a file name no existing attachment uses, or until the user ends the
            // import.
            string filename = (string)obj;
            while (true)
            {
                utils.Log.LogMessage("exam.client.attach", utils.LogLevel.Backend, "checkdupandaddfile");
                examdata.client.examProperties.AttachmentItem dupcheck = IsDuplicateFileName(filename);
                if (dupcheck == null)
                {
                    utils.Log.LogMessage("exam.client.attach", utils.LogLevel.Backend, "thread off");
                    ThreadedAddFile(filename);
                    utils.Log.LogMessage("exam.client.attach", utils.LogLevel.Backend, "return");
                    return;
                }
                else
                {
                    utils.Log.LogMessage("exam.client.attach", utils.LogLevel.Backend, "is duplicate");

                    // Requests the existing item's thumbnail on this thread if it was never
                    // requested, for the side-by-side comparison.
                    if (!requestedImgs.Contains(dupcheck.GetID())) // only fetches thumbs the first time
                    {
                        List<uint> thissingleum = new List<uint>();
                        thissingleum.Add(dupcheck.GetID());
                        RequestThumbnails(thissingleum);
                    }


                    delItemLocString del = new delItemLocString(showDuplicateDialog);
                    // A blocking Invoke runs the comparison dialog on the UI thread and hands its
                    // Object[] back here.
                    Object returnVal = this.Invoke(del, new Object[] { dupcheck, filename });

                    // Element 0 true ends the import and restores the layout; false means element
                    // 1 holds a renamed temporary copy whose name is checked again.
                    if ((bool)((Object[])returnVal)[0])
                    {
                        updateItemPanelWithNewItem(null);
                        return;
                    }
                    else
                        filename = (string)((Object[])returnVal)[1];
                }
            }
        }

        delegate Object[] delItemLocString(AttachmentItem item, string filename);
        /// <summary>
        /// Edit Attach Form
        /// </summary>
        /// <param name="item"></param>
        /// <param name="filename"></param>
        /// <returns></returns>
        private Object[] showDuplicateDialog(AttachmentItem item, string filename)
        {
            ClientExam.GeneralUseControls.ImageChoiceDialogBox cidb;
            // A temporary item built from the new file supplies the second thumbnail for the
            // comparison.
            AttachmentItem exist = new AttachmentItem();
            exist.AttachType = AttachmentTypeFromExtension(filename);
            exist.FileName = filename;

            var iid = ClientShell.imperosonateIfneeded();
            try
            {
                exist.readInFile(filename);
            }
            catch (Exception ex)
            {
                utils.Log.LogMessage("exam.client.attach", utils.LogLevel.Warning, "attach dialog - Error reading in File={0} ex={1}", filename, ex.ToString());
                MessageBoxEx.Show(ClientShell.getLanguagePhrase("Error reading in file") + ". " + ClientShell.getLanguagePhrase("If its a network location please copy the file to your desktop and try again"), ClientShell.getLanguagePhrase("Error reading in file"));
                // A read failure returns {true}, which makes the caller end the import.
                return new Object[] { true };
            }
            finally
            {
                ClientShell.unimperosonateIfneeded(iid);
            }

            // The existing image is looked up by id key in the list's image list; the new one
            // comes from the temporary item.
            cidb = new ClientExam.GeneralUseControls.ImageChoiceDialogBox(itemPanel1.LargeImageList.Images[item.GetID() + ""], exist.getThumbnailIcon(), Path.GetFileNameWithoutExtension(filename));

            DialogResult dr = cidb.ShowDialog(this);
            switch (dr)
            {
                // Yes means rename: the new name goes in the temp directory, with the original
                // extension appended when missing, e.g. "photo" with ".jpg" becomes photo.jpg
                // there.
                case DialogResult.Yes:  //User not need to accept attachment with conflicting filename, but instead wants to edit the file name
                    string filenameNew = Path.GetTempPath() + cidb.getNewName();
                    if (!filenameNew.EndsWith(Path.GetExtension(filename)))
                        filenameNew += Path.GetExtension(filename);

                    try
                    {
                        iid = ClientShell.imperosonateIfneeded();
                        try
                        {
                            // Overwrite is true, so an older temp copy with the same name is
                            // replaced.
                            File.Copy(filename, filenameNew, true);
                        }
                        finally
                        {
                            ClientShell.unimperosonateIfneeded(iid);
                        }

                        // The caller runs the duplicate check again on this new name.
                        filename = filenameNew;
                        return new Object[] { false, filename };
                    }
                    catch (Exception ex)
                    {
                        utils.Log.LogMessage("exam.client.attachdialog", utils.LogLevel.Error, "Exception when copying newnamed file ex=" + ex.ToString());
                    }
                    break;
                // No means use the existing attachment: its row is selected and focused so Add can
                // return it.
                case DialogResult.No:  //UseAccepted
                    foreach (ListViewItem lvi2 in itemPanel1.Items)
                    {
                        if ((uint)lvi2.Tag == item.GetID())
                        {
                            lvi2.Selected = true;
                            itemPanel1.Select();
                            break;
                        }
                    }
                    break;
            }

            // Any other result, such as closing the comparison dialog, also ends the import.
            return new Object[] { true };
        }

        /// <summary>
        /// Check to ensure that the filename that is being appended does not already exist in the directory  
        /// </summary>
        /// <param name="filename">Attachment filename</param>
        /// <returns></returns>
        private AttachmentItem IsDuplicateFileName(string filename)
        {
            // Compares only the name part of the path with each stored FileName, case-sensitively;
            // "C:\a\Photo.jpg" matches "Photo.jpg" but not "photo.jpg". The first match is
            // returned.
            foreach (KeyValuePair<uint, AttachmentItem> keypair in this.attItems)
            {
                string fileToAttach = Path.GetFileName(filename);
                if (keypair.Value.FileName != null && keypair.Value.FileName.Equals(fileToAttach))
                {
                    return keypair.Value; // file exists
                }
            }
            return null; // file doesn't exist
        }

        /// <summary>
        /// Reads in the file and adds it to the file store
        /// </summary>
        /// <param name="ofile"></param>
        private void ThreadedAddFile(object ofile)
        {
            // Only a string argument does anything; anything else returns without restoring the
            // buttons.
            if (ofile != null && ofile is string)
            {
                // FileName is set to the full path and the type is derived from its extension.
                string file = (string)ofile;
                utils.Log.LogMessage("exam.client.attach", utils.LogLevel.Backend, "threadedaddfile filename=" + file);
                AttachmentItem newItem = new AttachmentItem();
                newItem.FileName = file;
                newItem.AttachType = AttachmentTypeFromExtension(file);
                utils.Log.LogMessage("exam.client.attach", utils.LogLevel.Backend, "reading in file=" + file);
                var iid = ClientShell.imperosonateIfneeded();
                try
                {
                    // The whole file is read under impersonation, undone in the finally block.
                    newItem.readInFile(file);
                }
                catch (Exception ex)
                {
                    utils.Log.LogMessage("exam.client.attach", utils.LogLevel.Warning, "attach dialog - Error reading in File={0} ex={1}", file, ex.ToString());
                    MessageBoxEx.Show(ClientShell.getLanguagePhrase("Error reading in file") + ". " + ClientShell.getLanguagePhrase("If its a network location please copy the file to your desktop and try again"), ClientShell.getLanguagePhrase("Error reading in file"));

                    // A read failure restores the layout and buttons, then returns.
                    updateItemPanelWithNewItem(null);
                    return;// quit out and retry
                }
                finally
                {
                    ClientShell.unimperosonateIfneeded(iid);
                }
                
                utils.Log.LogMessage("exam.client.attach", utils.LogLevel.Backend, "create Server for addFile");

                // Without a client shell the item goes straight to the file store, with no
                // transfer server or progress events.
                if ((((clientstores.ClientExamMassStore)massStore).ClientShell) == null)
                {
                    utils.Log.LogMessage("exam.client.attach", utils.LogLevel.Backend, "ClientShell = null - must be offline.");
                
                    utils.Log.LogMessage("exam.client.attach", utils.LogLevel.Backend, "updating in massstore");
                    massStore.getFileStore().addFile(newItem);
                }

                else
                {
                ((clientstores.ClientExamMassStore)massStore).ClientShell.fileSvrSetup = true;
                
                ((clientstores.ClientExamMassStore)massStore).ClientShell.m_FileSvr = new FileTransferServer.Server();
                ((clientstores.ClientExamMassStore)massStore).ClientShell.m_FileSvr.TheProgressDelegate += ProgressUpdate;
                ((clientstores.ClientExamMassStore)massStore).ClientShell.m_FileSvr.TheFileCompleteDelegate += FileComplete;
                ((clientstores.ClientExamMassStore)massStore).ClientShell.m_FileSvr.SetExceptionHandlerDelegate(new ExceptionHandlerDelegate(fileTransferException));
                // The shell's server was just created with progress, completion and exception
                // handlers hooked; the addFile call below blocks this pool thread while those
                // handlers update the bar.
                utils.Log.LogMessage("exam.client.attach", utils.LogLevel.Backend, "updating in massstore");
                massStore.getFileStore().addFile(newItem);
                utils.Log.LogMessage("exam.client.attach", utils.LogLevel.Backend, "Finished updating in massstore");
                ((clientstores.ClientExamMassStore)massStore).ClientShell.fileSvrSetup = false;
                // Re-read because CancelUploadThreaded may have stopped the server and set it to
                // null during addFile.
                var fileSvr = ((clientstores.ClientExamMassStore)massStore).ClientShell.m_FileSvr;
                if (fileSvr != null)
                {
                fileSvr.TheProgressDelegate -= ProgressUpdate;
                
                fileSvr.TheFileCompleteDelegate -= FileComplete;
                ((clientstores.ClientExamMassStore)massStore).ClientShell.m_FileSvr = null;
                }
                }
                // After a cancel the new item is not listed; CancelUpload has already restored the
                // layout.
                if (!cancelled)
                {
                utils.Log.LogMessage("exam.client.attach", utils.LogLevel.UI, "add thumb to panel and show panel");
                this.updateItemPanelWithNewItem(newItem);

                }
            }
        }
        /// <summary>
        /// Edit Attach form
        /// </summary>
        /// <param name="ex"></param>
        delegate void delException(Exception ex);
        private void fileTransferException(Exception ex)
        {
            // Raised from the transfer server; BeginInvoke through the progress bar moves the
            // update to the UI thread.
            if (this.uploadProgress.InvokeRequired)
            {
                this.uploadProgress.BeginInvoke(new delException(fileTransferException), new object[] { ex });
                return;
            }
            utils.Log.LogMessage("exam.client.attach", utils.LogLevel.Warning, "filetrtansfer Exception ex={0}", ex.ToString());
            // The bar is filled and its text shows the error message; the buttons stay as they
            // are.
            this.uploadProgress.Value = 100;
            this.uploadProgress.Text = ClientShell.getLanguagePhrase("There was an Exception uploading the file");
        }
        /// <summary>
        /// Edit Attach form
        /// </summary>
        /// <param name="filename"></param>
        delegate void delstring(string filename);
        private void FileComplete(string filename)
        {
            if (this.uploadProgress.InvokeRequired)
            {
                this.uploadProgress.BeginInvoke(new delstring(FileComplete), new object[] { filename });
                return;
            }
            utils.Log.LogMessage("exam.client.attach", utils.LogLevel.Backend, "Finished updating fileComplete filename={0}", filename);
            // Marks the bar complete; the layout is restored later, when ThreadedAddFile calls
            // updateItemPanelWithNewItem.
            this.uploadProgress.Value = 100;
        }

        /// <summary>
        /// Edit Attach form
        /// </summary>
        /// <param name="current"></param>
        /// <param name="target"></param>
        delegate void dellonglong(long cur, long targ);
        private void ProgressUpdate(long current, long target)
        {
            if (this.uploadProgress.InvokeRequired)
            {
                this.uploadProgress.BeginInvoke(new dellonglong(ProgressUpdate), new object[] { current, target });
                return;
            }
            // Percentage of bytes sent, e.g. current 512000 of target 2048000 gives 25, then
            // truncated to int.
            double value = (Convert.ToDouble(current) / Convert.ToDouble(target)) * 100;
            utils.Log.LogMessage("exam.client.attach", utils.LogLevel.Backend, "progress updating value={0}", value);
            this.uploadProgress.Value = (int)value;
        }

        /// <summary>
        /// Restores the dialog after an upload and adds the new item to the list
        /// </summary>
        /// <param name="it">An attachment item to add to the list</param>
        void updateItemPanelWithNewItem(AttachmentItem it)
        {
            if (_ctrlParent.InvokeRequired)
            {
                _ctrlParent.BeginInvoke(new DELupdateItemPanelWithNewItem(updateItemPanelWithNewItem), new object[]{it});
                return;
            }

            // The form shrinks back to 8 pixels below the Import button, 400 with designer
            // positions, while controls are top-anchored, hiding the progress bar.
            this.removeBottomAnchor();
            this.ClientSize = new System.Drawing.Size(this.ClientSize.Width, this.btnImport.Bottom + 8);
            this.uploadProgress.Visible = false;
            this.addBottomAnchor();
            this.btnImport.Enabled = true;
            this.btnDelete.Enabled = true;
            this.btnAdd.Enabled = true;


            // Null only restores the layout and buttons, as after cancel, duplicate handling or a
            // read failure.
            if (it != null)
            {
                // The new id is marked as already requested because its thumbnail comes straight
                // from the item, not from the store.
                this.DctImages.Add(it.GetID());
                this.itemPanel1.LargeImageList.Images.Add(it.GetID() + "", it.getThumbnailIcon());
                // Dictionary.Add throws ArgumentException if this id is already present.
                this.attItems.Add(it.GetID(), it);
                this.requestedImgs.Add(it.GetID());
                ListViewItem lvi = new ListViewItem(it.FileName, it.GetID() + "");
                lvi.Tag = it.GetID();
                lvi.Selected = true;
                itemPanel1.Items.Add(lvi);
                itemPanel1.Select();
            }
        }
        #endregion UI Button events Add/Import/Cancel

        #region on user interaction
        private void btnDelete_Click(object sender, EventArgs e)
        {
            this.deleteSelectedItem();
        }

        private void deleteSelectedItem()
        {
            if (this.itemPanel1.SelectedItems.Count > 0)
            {
                ListViewItem lvi = this.itemPanel1.SelectedItems[0];
                // Scrolls the row into view before the confirmation box names the file.
                lvi.EnsureVisible();
                uint itemID = (uint)lvi.Tag;
                AttachmentItem ai = this.attItems[itemID];




                if (MessageBoxEx.Show(this, ai.FileName + "\n" + ClientShell.getLanguagePhrase("Are You Sure?"),
                    ClientShell.getLanguagePhrase("Delete Attachment "), MessageBoxButtons.YesNo) == DialogResult.Yes)
                {

                    // The removal runs on a pool thread, with the id passed boxed as a uint.
                    ThreadPool.QueueUserWorkItem(new WaitCallback(ThreadedRemoveFile), itemID);
                }
            }
        }
        /// <summary>
        /// Edit Attach form
        /// </summary>
        /// <param name="obj"></param>
        private void ThreadedRemoveFile(object obj)
        {
            // The else belongs to the inner if, so the in-use message appears only when the id is
            // a uint and removeFile returns false.
            if (obj != null && obj is uint)
                if (((clientstores.ClientExamMassStore)massStore).removeFile((uint)obj))
                    removeItemFromItemsPanel(obj);
                else
                    tellUserCannotDeleteFile(new object());
        }

        /// <summary>
        /// Edit Attach form
        /// </summary>
        /// <param name="obj"></param>
        private void removeItemFromItemsPanel(object obj)
        {
            if (_ctrlParent.InvokeRequired)
            {
                _ctrlParent.BeginInvoke(new Action<object>(removeItemFromItemsPanel), new object[] { obj });
                return;
            }

            // Drops the id from all three tracking collections and the image list, then removes
            // its row.
            if (obj != null && obj is uint)
            {
                uint itemID = (uint)obj;
                this.DctImages.Remove(itemID);
                this.itemPanel1.LargeImageList.Images.RemoveByKey(itemID + "");
                this.attItems.Remove(itemID);
                this.requestedImgs.Remove(itemID);

                foreach (ListViewItem lvi in this.itemPanel1.Items)
                {
                    if ((uint)lvi.Tag == itemID)
                        itemPanel1.Items.Remove(lvi);

                }
                // Removing a row can shift others into view, so their thumbnails are requested.
                this.CheckAndUpdateThumbs();
            }
        }
        /// <summary>
        /// Tells the user that the file is in use and cannot be deleted
        /// </summary>
        /// <param name="obj"></param>
        private void tellUserCannotDeleteFile(object obj)
        {
            if (_ctrlParent.InvokeRequired)
            {
                // Re-posts itself with a fresh object through the parent so the message box opens
                // on the UI thread.
                _ctrlParent.BeginInvoke(new Action<object>(tellUserCannotDeleteFile), new object[] { new object() });
                return;
            }

            MessageBoxEx.Show(this,
                    ClientShell.getLanguagePhrase("is currently in use in a Question(s)"),
                    ClientShell.getLanguagePhrase("Cannot Delete File"), MessageBoxButtons.OK);
        }




        /// <summary>
        /// Edit Attach 
        /// </summary>
        private void itemPanel1_SelectedIndexChanged(object sender, EventArgs e)
        {
            this.selectItem();
        }

        /// <summary>
        /// Edit Attach 
        /// </summary>
        private void selectItem()
        {
            if (this.itemPanel1.SelectedItems.Count > 0)
            {
                ListViewItem lvi = this.itemPanel1.SelectedItems[0];
                // Image attachments show their pixel size, e.g. "Width 800 Height 600" in the
                // active language; other types clear the label.
                AttachmentItem item = this.attItems[(uint)lvi.Tag];
                if (item.AttachType != AttachmentType.IMAGE)
                {
                    try
                    {
                        this.lblImageInfo.Text = "";
                    }
                    catch (Exception ex)
                    {
                        utils.Log.LogMessage("exam.client.editattachselectdialog", utils.LogLevel.Error, "exception in itemPanel1_SelectedIndexChanged attach !image error={0}", ex);
                    }
                }
                else
                {
                    try
                    {
                        this.lblImageInfo.Text = ClientShell.getLanguagePhrase("Width") + " " + item.size.Width
                     + " " + ClientShell.getLanguagePhrase("Height") + " " + item.size.Height;
                    }
                    catch (Exception ex)
                    {
                        utils.Log.LogMessage("exam.client.editattachselectdialog", utils.LogLevel.Error, "exception in itemPanel1_SelectedIndexChanged attach is image error={0}", ex);
                    }
                }
            }
        }


        /// <summary>
        /// Edit Attach
        /// </summary>
        /// <param name="filename"></param>
        /// <returns></returns>
        static AttachmentType AttachmentTypeFromExtension(string filename)
        {
            // GetExtension includes the leading dot; lowering it lets ".JPG" match the cases
            // below.
            string extension = Path.GetExtension(filename).ToLowerInvariant();

            string ext;

            // A name without an extension is treated as a plain file.
            if (string.IsNullOrEmpty(extension))
                return AttachmentType.FILE;

            ext = extension.Substring(1); // trim dot in front


            // These extensions mirror those in imageFilter.
            switch (ext)
            {
                case "jpg":
                case "jpeg":
                case "gif":
                case "png":
                case "bmp":
                case "tga":
                case "tif":
                case "tiff":
                    return AttachmentType.IMAGE;
                default:
                    return AttachmentType.FILE;
            }
        }

        #endregion on user interaction

        #region thumbnails
        /// <summary>
        /// Mouse wheel event of the itempanel updates the display
        /// </summary>
        private void itemPanel1_MouseWheel(object sender, MouseEventArgs e)
        {
            this.CheckAndUpdateThumbs();
        }

        /// <summary>
        /// Scroll event of the itempanel updaetes the display
        /// </summary>
        private void itemPanel1_Scroll(object sender, ScrollEventArgs e)
        {
            this.CheckAndUpdateThumbs();
        }

        /// <summary>
        /// checks the thumbnails currently being displayed and will try to update if appropriate.
        /// </summary>
        private void CheckAndUpdateThumbs()
        {
            // Skipped while the list is hidden, since nothing is on screen to fill.
            if (this.itemPanel1.Visible)
            {
                List<uint> visibleItems = GetIndexes(itemPanel1);
                if (visibleItems.Count > 0)
                    ThreadPool.QueueUserWorkItem(new WaitCallback(RequestThumbnails), visibleItems);
            }
        }
        /// <summary>
        /// Edit Attach Form
        /// </summary>
        /// <param name="ListViewething"></param>
        /// <returns></returns>
        private List<uint> GetIndexes(ListView ListViewething)
        {
            List<uint> visibleItems = new List<uint>();
            for (int i = 0; i < ListViewething.Items.Count; i++)
            {
                ListViewItem lvi = ListViewething.Items[i];
                uint currentIndex = (uint)lvi.Tag;
                // Skips ids already requested, then keeps rows whose rectangle overlaps the client
                // area and whose id is in DctImages.
                if (!requestedImgs.Contains(currentIndex))
                {
                    System.Drawing.Rectangle thumbnailRect = ListViewething.GetItemRect(i);
                    if (thumbnailRect.IntersectsWith(ListViewething.ClientRectangle))
                        if (this.DctImages.Contains(currentIndex))
                            visibleItems.Add(currentIndex);
                }
            }
            return visibleItems;
        }

        #endregion thumbnails

        #region  userinterface notation
        /// <summary>
        /// Edit Attach Form
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void itemPanel1_PreviewKeyDown(object sender, PreviewKeyDownEventArgs e)
        {
            // Enter adds as the Add button does, Escape closes with Cancel, and Delete asks to
            // delete the selected row.
            switch (e.KeyCode)
            {
                case Keys.Return:
                    this.TriggerAdd();
                    break;
                case Keys.Escape:
                    this.DialogResult = DialogResult.Cancel;
                    break;
                case Keys.Delete:
                    deleteSelectedItem();
                    break;
            }
        }

        /// <summary>
        /// Edit Attach 
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void itemPanel1_ItemActivate(object sender, EventArgs e)
        {
            // Activating a row, for example by double-click, behaves like pressing Add.
            TriggerAdd();
        }

        /// <summary>
        /// Edit Attach 
        /// </summary>
        private void itemPanel1_SizeChanged(object sender, EventArgs e)
        {
            // A resize can bring new rows into view, so their thumbnails are requested.
            CheckAndUpdateThumbs();
        }
        #endregion  userinterface notation

        /// <summary>
        /// Checks the formclosing arguement to see what the user wants to do
        /// </summary>
        private void EditAttachSelectDialog_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Only a user close during an upload asks; Yes queues the cancel and lets the form
            // close, No sets e.Cancel to keep it open.
            if (this.uploadProgress.Visible && e.CloseReason == CloseReason.UserClosing)
            {
                string wtitl = ClientShell.getLanguagePhrase("In Progress");
                if (MessageBoxEx.Show(this, wtitl + " " + ClientShell.getLanguagePhrase("Would you like to Cancel the Upload?"),
                    wtitl, MessageBoxButtons.YesNo) == DialogResult.Yes)
                {
                    ThreadPool.QueueUserWorkItem(new WaitCallback(CancelUploadThreaded));
                }
                else
                    e.Cancel = true;
            }

        }
    }
}
