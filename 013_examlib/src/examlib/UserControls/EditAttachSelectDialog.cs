/*
 * Lists the stored attachments of one type as thumbnails in a modal Windows Forms dialog, and lets
 * the user pick one, import a new file or delete one. Loading starts on the UI thread. The store
 * is queried on a pool thread, and the results come back to PopulateFromList on the UI thread,
 * which adds hourglass placeholders. Real thumbnails are then fetched only for items in view,
 * through RequestThumbnails and UpdateImagesOfIds. An import runs btnImport_Click, then
 * checkDupAndAddFile and ThreadedAddFile on a pool thread. Upload callbacks drive the progress
 * bar, and updateItemPanelWithNewItem restores the form. The id lists and dictionary all share one
 * key, the store id: each ListViewItem carries it in Tag, and its image key is that id written in
 * decimal.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using System.Collections.Generic;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using stores;
using clientstores;
using ClientExam;
using System.Drawing;
using System.IO;



namespace examlib.UserControls
{
    public class EditAttachSelectDialog : Office2007Form
    {
        /// <summary>
        /// Offered as the open-file filter for the Image dialog type; the eight extensions match
        /// those AttachmentTypeFromExtension maps to Image.
        /// </summary>
        const string imageFilter = "Images|*.jpg;*.jpeg;*.gif;*.png;*.bmp;*.tga;*.tif;*.tiff";

        #region member vars
        /// <summary>
        /// Source of the file store; the cancel, import and delete paths cast it to
        /// ClientExamMassStore and so need that concrete type.
        /// </summary>
        IExamMassStore massStore;

        /// <summary>
        /// Chooses which summaries are fetched (passed as an int to GetSummaryXMLOfType) and which
        /// filter the import file picker uses.
        /// </summary>
        AttachmentType _DialogType = AttachmentType.txtOther;

        /// <summary>
        /// Ids returned by the last summary load, plus imported ones; GetIndexes only requests
        /// thumbnails for ids found here.
        /// </summary>
        List<uint> DctImages = new List<uint>();
        /// <summary>
        /// Parsed attachment per id, read by selection info, delete confirmation and the duplicate
        /// file-name check.
        /// </summary>
        Dictionary<uint, AttachmentItem> attItems = new Dictionary<uint, AttachmentItem>();
        object oLockUI = new object();
        /// <summary>
        /// Ids whose thumbnail has been asked for or is already known, so RequestThumbnails and
        /// GetIndexes never ask twice; cleared on reload, filled on import, emptied of an id on
        /// delete.
        /// </summary>
        List<uint> requestedImgs = new List<uint>();
        /// <summary>
        /// Serialises RequestThumbnails so two queued batches cannot both filter and then fetch the
        /// same ids.
        /// </summary>
        object oLockRequestThumbs = new object();
        /// <summary>
        /// Control whose InvokeRequired and BeginInvoke move the panel updaters onto the UI thread.
        /// </summary>
        Control _ctrlParent;
        /// <summary>
        /// Set by CancelUploadThreaded and cleared when a new upload starts, so an upload that
        /// finishes after being cancelled is not added to the panel.
        /// </summary>
        bool cancelled = false;
        object oUpdateImagesOfIdsLockMe = new object();
        #endregion

        /// <summary>
        /// Delegate shapes used to re-post methods onto the UI thread with their arguments.
        /// </summary>
        private delegate void DELupdateItemPanelWithNewItem(AttachmentItem it);
        private delegate void delEmpty();
        private delegate void delException(Exception ex);
        private delegate object[] delItemLocString(AttachmentItem item, string filename);
        private delegate void delPopulateFromList(object idToShow, Dictionary<uint, string> itemsummary);
        private delegate void delUpdateImagesOfIds(uint[] ids, List<Image> imageList);
        private delegate void dellonglong(long cur, long targ);
        private delegate void delstring(string filename);

        /// <summary>
        /// Builds the form, localises the captions and starts the first asynchronous load with
        /// nothing preselected.
        /// </summary>
        public EditAttachSelectDialog(Control ctrlParent, IExamMassStore p_massStore, AttachmentType DialogType)
        {
            _ctrlParent = ctrlParent;
            this.massStore = p_massStore;
            this._DialogType = DialogType;


            InitializeComponent();
            this.Text = "Taltetra - " + ClientShell.getLanguagePhrase("Add / Import Attachment");

            this.Icon = ClientExam.Properties.Resources.taltetraIcon;
            btnAdd.Text = ClientShell.getLanguagePhrase("Add");
            btnCancel.Text = ClientShell.getLanguagePhrase("Cancel");
            btnImport.Text = ClientShell.getLanguagePhrase("Import");
            btnDelete.Text = ClientShell.getLanguagePhrase("Delete");


            // InitializeComponent hooks Scroll but not MouseWheel; without this, wheel scrolling
            // would bring items into view without requesting their thumbnails.
            itemPanel1.MouseWheel += new MouseEventHandler(itemPanel1_MouseWheel);
            // A plain object is passed as idToShow, and PopulateFromList only selects when
            // idToShow is a uint, so no item is preselected.
            getSummaryListAndDisplay(new object());
        }

        #region getting and populating summary xml 

        /// <summary>
        /// Runs its UI part on the UI thread, re-posting itself if needed, then queues the store
        /// query on the pool.
        /// </summary>
        void getSummaryListAndDisplay(object idToShow)
        {
            if (_ctrlParent.InvokeRequired)
            {
                _ctrlParent.BeginInvoke(new Action<object>(getSummaryListAndDisplay), idToShow);
                return;
            }
            itemPanel1.Items.Clear();
            attItems.Clear();
            // A fresh ImageList drops every image keyed by the old ids. Thumbnails are shown at 80
            // by 60.
            itemPanel1.LargeImageList = new ImageList();
            itemPanel1.LargeImageList.ImageSize = new Size(80, 60);
            
            ThreadPool.QueueUserWorkItem(ThreadedgetAttachmentList, idToShow);

        }

        /// <summary>
        /// Runs on a pool thread. Clearing requestedImgs here means every thumbnail is requested
        /// again after a reload.
        /// </summary>
        private void ThreadedgetAttachmentList(object idToShow)
        {

            IFileStore filestore = massStore.getFileStore();

            Dictionary<uint, string> itemsummary = filestore.GetSummaryXMLOfType((int)_DialogType);
            DctImages.Clear();
            requestedImgs.Clear();
            foreach (uint id in itemsummary.Keys)
            {
                DctImages.Add(id);
            }

            PopulateFromList(idToShow, itemsummary);
        }

        
        /// <summary>
        /// Adds one ListViewItem per summary entry with an hourglass placeholder image. It then
        /// queues a thumbnail request only for items whose icon lies inside the visible client
        /// area; the rest are fetched later when scrolling, wheel or resize calls
        /// CheckAndUpdateThumbs.
        /// </summary>
        void PopulateFromList(object idToShow, Dictionary<uint, string> itemsummary)
        {
            if (_ctrlParent.InvokeRequired)
            {
                _ctrlParent.BeginInvoke(new delPopulateFromList(PopulateFromList), idToShow, itemsummary);
                return;
            }

            lock (oLockUI)
            {

                List<uint> toDisp = new List<uint>();
                Enabled = true;
                // With Sorting set, the ListView keeps its items ordered by their text, which is
                // the file name.
                itemPanel1.Sorting = SortOrder.Ascending;
                itemPanel1.Sort();

                foreach (KeyValuePair<uint, string> kvp in itemsummary)
                {
                    // Image key is the id in decimal; for example, id 42 becomes "42", the same
                    // key that UpdateImagesOfIds, updateItemPanelWithNewItem and
                    // removeItemFromItemsPanel use.
                    string key = string.Format("{0}", kvp.Key);

                    itemPanel1.LargeImageList.Images.Add(key, ClientExam.Properties.Resources.Hourglass);

                    AttachmentItem attach = AnswerUtils.populateAttachmentItemFromSummaryXML(kvp.Value);
                    attach.SetID(kvp.Key);
                    utils.Log.LogMessage("exam.client.filestore", utils.LogLevel.DEBUG,"dialog attach loaded id=" + kvp.Key +"itemid="+ attach.GetID());
                    // Dictionary.Add throws on an existing key, so any earlier entry for this id
                    // is removed first and replaced.
                    if (attItems.ContainsKey(kvp.Key))
                    {
                        attItems.Remove(kvp.Key);
                    }
                    attItems.Add(kvp.Key, attach);

                    ListViewItem li = new ListViewItem(attach.FileName, key);
                    li.Tag = kvp.Key;

                    // The id to show is only honoured when it was boxed as a uint; any other
                    // object selects nothing.
                    if ((idToShow is uint) && kvp.Key == (uint)idToShow)
                    {
                        li.Selected = true;
                    }
                    itemPanel1.Items.Add(li);
                }

                foreach (ListViewItem lv in itemPanel1.Items)
                {
                    // Only items whose icon rectangle overlaps the panel's visible area are queued
                    // for a real thumbnail.
                    Rectangle r = lv.GetBounds(ItemBoundsPortion.Icon);

                    if (r.IntersectsWith(itemPanel1.ClientRectangle))
                    {
                        toDisp.Add((uint)lv.Tag);
                    }

                }
                itemPanel1.Select();


                if (toDisp.Count > 0)
                {
                    ThreadPool.QueueUserWorkItem(RequestThumbnails, toDisp);
                }
            }
        }

        /// <summary>
        /// Filters the list in place, dropping ids already requested, and marks the rest as
        /// requested before the store call. It then fetches their thumbnails and hands them to the
        /// UI thread. It runs on a pool thread, and also directly on the duplicate-check thread.
        /// </summary>
        void RequestThumbnails(object ouiIDs)
        {
            lock (oLockRequestThumbs)
            {
                List<uint> uiIDs = (List<uint>)ouiIDs;
                // The index only advances when nothing is removed; for example, with [3,5,7] and 5
                // already requested, 3 is kept at i=0, 5 is removed at i=1, and 7 then moves to
                // i=1 and is checked there.
                for (int i = 0; i < uiIDs.Count; )
                {
                    if (requestedImgs.Contains(uiIDs[i]))
                    {
                        uiIDs.RemoveAt(i);
                    }
                    else
                    {
                        i++;
                    }
                }

                if (uiIDs.Count > 0)
                {
                    uint[] uids = uiIDs.ToArray();
                    // Ids are marked before the fetch. If the store returns no images, they stay
                    // marked and are not asked for again until the next reload.
                    requestedImgs.AddRange(uids);
                    List<Image> iarray = massStore.getFileStore().GetThumbnails(uids);
                    if (iarray.Count > 0)
                    {
                        // UpdateImagesOfIds pairs ids[i] with imageList[i], so the store's list
                        // must follow the order of uids and hold at least as many images.
                        UpdateImagesOfIds(uids, iarray);
                        // Pauses 10 ms while still holding the lock, so the next queued batch
                        // starts at least that much later.
                        Thread.Sleep(10);
                    }
                }
            }
        }

        /// <summary>
        /// Swaps each placeholder for its thumbnail under the same key. The ListView items refer to
        /// images by key, so their icons change without touching the items, and Invalidate repaints
        /// the form.
        /// </summary>
        private void UpdateImagesOfIds(uint[] ids, List<Image> imageList)
        {
            if (_ctrlParent.InvokeRequired)
            {
                _ctrlParent.BeginInvoke(new delUpdateImagesOfIds(UpdateImagesOfIds), ids, imageList);
                return;
            }
            lock (oUpdateImagesOfIdsLockMe)
            {
                for (int i = 0; i < ids.Length; i++)
                {
                    if (!itemPanel1.LargeImageList.Images.ContainsKey(ids[i] + ""))
                    {
                        itemPanel1.LargeImageList.Images.Add(ids[i] + "", imageList[i]);
                    }
                    else
                    {
                        // ImageList keys must be unique, so an existing image for the id is
                        // removed before the new one is added.
                        itemPanel1.LargeImageList.Images.RemoveByKey(ids[i] + "");
                        itemPanel1.LargeImageList.Images.Add(ids[i] + "", imageList[i]);
                    }
                }
                Invalidate();
            }

        }
        #endregion

        #region buttons for import/adding/closing
        private void btnAdd_Click(object sender, EventArgs e)
        {            
            TriggerAdd();
        }

        /// <summary>
        /// FileID is uint.MaxValue when nothing is selected. Leaving DialogResult at None keeps the
        /// modal dialog open, so Add, Enter or activation with no selection does nothing.
        /// </summary>
        private void TriggerAdd()
        {
            if (FileID != uint.MaxValue)
            {
                DialogResult = DialogResult.OK;
            }
            else
            {
                this.DialogResult = System.Windows.Forms.DialogResult.None;
            }
        }
        /// <summary>
        /// btnImport is disabled only while an upload runs. When it is enabled, Cancel closes the
        /// dialog. Otherwise Cancel stops the upload on a pool thread and leaves the dialog open.
        /// </summary>
        private void btnCancel_Click(object sender, EventArgs e)
        {
            if (btnImport.Enabled)
            {
                DialogResult = DialogResult.Cancel;
            }
            else
            {
                // going to fire off cancel - cancel is quite fast but dont want to delay


                ThreadPool.QueueUserWorkItem(CancelUploadThreaded);
            }
        }

        /// <summary>
        /// Uses the blocking Invoke to reset the bar. It then restores the normal layout and
        /// buttons through updateItemPanelWithNewItem(null).
        /// </summary>
        private void CancelUpload()
        {
            if (InvokeRequired)
            {
                Invoke(new delEmpty(CancelUpload));
                return;
            }

            uploadProgress.Value = 0;
            updateItemPanelWithNewItem(null);
        }
        /// <summary>
        /// Sets cancelled before stopping anything, so a ThreadedAddFile whose addFile returns
        /// later skips adding the item. It then cancels the store's add and stops and detaches the
        /// shell's transfer server when one is present.
        /// </summary>
        private void CancelUploadThreaded(object obj)
        {
            cancelled = true;
            ((ClientFileStore)((ClientExamMassStore)massStore).getFileStore()).CancelAddFile();
            var shell = ((ClientExamMassStore)massStore).ClientShell;
            var fileSvr = shell != null ? shell.m_FileSvr : null;
            if (fileSvr != null)
            {
                fileSvr.Stop();
                shell.m_FileSvr = null;
            }
            
            CancelUpload();
        }

        #endregion


        #region properties
        /// <summary>
        /// Id of the selected item, or uint.MaxValue when there is none; MultiSelect is off, so at
        /// most one item is selected.
        /// </summary>
        public uint FileID
        {
            get
            {
                if (itemPanel1.SelectedItems.Count > 0)
                {
                    return (uint)itemPanel1.SelectedItems[0].Tag;
                }
                return uint.MaxValue;
            }
        }

        #endregion

        /// <summary>
        /// Loops only when the chosen file is too large and the user asks to pick another. The
        /// picker is the shell's impersonated open when a shell exists, otherwise a plain
        /// OpenFileDialog. Any dialog type other than Image or txtOther keeps the "*.*|*.*" filter.
        /// </summary>
        private void btnImport_Click(object sender, EventArgs e)
        {
            bool loop = true;
            while (loop)
            {
                loop = false;
                string file = null;
                string filterString = "*.*|*.*";

                switch (_DialogType)
                {
                    case AttachmentType.Image:
                        filterString = imageFilter;
                        break;
                    case AttachmentType.txtOther:
                        filterString = "All Files(*.*)|*.*";
                        break;
                }

                utils.Log.LogMessage("exam.client.attach", utils.LogLevel.TRACE,"opening fileDialog");
                if (((ClientExamMassStore)massStore).ClientShell != null)
                {
                    file = (string)((ClientExamMassStore)massStore).ClientShell.Impersonate("User_Open", filterString);
                }
                else
                {
                    OpenFileDialog fd = new OpenFileDialog();
                    fd.Filter = filterString;
                    if (fd.ShowDialog(this) == DialogResult.OK)
                    {
                        file = fd.FileName;
                    }
                }

                if (!string.IsNullOrEmpty(file))
                {
                    utils.Log.LogMessage("exam.client.attach", utils.LogLevel.TRACE,"got fileDialog selected");

                    long fileLength = StaticValues.MaxFileSize;

                    // The length is read between the impersonate and unimpersonate calls, and the
                    // finally keeps that pairing even when FileInfo throws.
                    object oStatus = ClientShell.imperosonateIfneeded();
                    try
                    {
                        utils.Log.LogMessage("exam.client.attach", utils.LogLevel.DEBUG,"checking filelength");

                        fileLength = (new FileInfo(file)).Length;
                    }
                    catch (Exception ex)
                    {
                        utils.Log.LogMessage("exam.client.attach", utils.LogLevel.ERROR,"attach dialog - Error reading length File={0} ex={1}", file, ex.ToString());
                        MessageBoxEx.Show(ClientExam.ClientShell.getLanguagePhrase("Error reading in file") + ". " + ClientExam.ClientShell.getLanguagePhrase("If its a network location please copy the file to your desktop and try again"), ClientExam.ClientShell.getLanguagePhrase("Error reading in file"));
                        return;
                    }
                    finally
                    {
                        ClientShell.unimperosonateIfneeded(oStatus);
                    }
                    utils.Log.LogMessage("exam.client.attach", utils.LogLevel.DEBUG,"thread off to read in file={0}", file);

                    // Strict comparison: a file of exactly MaxFileSize bytes is rejected.
                    if (fileLength < StaticValues.MaxFileSize)
                    {
                        // Cleared so a cancel from an earlier upload does not suppress this one.
                        cancelled = false;
                        btnImport.Enabled = false;
                        btnDelete.Enabled = false;
                        btnAdd.Enabled = false;
                        // Controls are anchored to the top while ClientSize changes so they stay
                        // put. The height grows to btnImport.Bottom plus the bar height plus 8.
                        // With the designer sizes that is 392 + 36 + 8 = 436, which uncovers the
                        // bar at y 398. Bottom anchors are restored afterwards so user resizing
                        // still works.
                        removeBottomAnchor();
                        
                        ClientSize = new Size(ClientSize.Width, btnImport.Bottom + uploadProgress.Height + 8);
                        addBottomAnchor();
                        uploadProgress.Value = 0;
                        uploadProgress.Visible = true;
                        // Returns before the loop can repeat; the rest of the import continues on
                        // the pool thread.
                        ThreadPool.QueueUserWorkItem(checkDupAndAddFile, file);
                        return;
                    }
                    else
                    {
                        string toTell = string.Format(ClientExam.ClientShell.getLanguagePhrase("The File You selected is over the individual file size limit,") + " ({0}Mb)" + ClientExam.ClientShell.getLanguagePhrase("please pick a smaller file") + "\r\n" + ClientExam.ClientShell.getLanguagePhrase("Would you like to pick another file?"), LanviRo.clsUtils.ConvertBytestoMB(StaticValues.MaxFileSize));
                        if (DevComponents.DotNetBar.MessageBoxEx.Show(this, toTell, ClientExam.ClientShell.getLanguagePhrase("Size Limit Exceded"), MessageBoxButtons.YesNo) == DialogResult.Yes)
                        {
                            loop = true;
                        }
                    }
                }
            }

        }

        /// <summary>
        /// Top-anchored layout used while the form height is changed in code; paired with
        /// addBottomAnchor.
        /// </summary>
        private void removeBottomAnchor()
        {
            itemPanel1.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            lblImageInfo.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            uploadProgress.Anchor = AnchorStyles.Top |  AnchorStyles.Left | AnchorStyles.Right;
            btnImport.Anchor = AnchorStyles.Top | AnchorStyles.Left;
            btnDelete.Anchor = AnchorStyles.Top | AnchorStyles.Left;
            btnAdd.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            btnCancel.Anchor = AnchorStyles.Top | AnchorStyles.Right;
        }
        /// <summary>
        /// Restores the designer's bottom-anchored layout, in which only the list stretches
        /// vertically.
        /// </summary>
        private void addBottomAnchor()
        {
            itemPanel1.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            lblImageInfo.Anchor = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            uploadProgress.Anchor = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            btnImport.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            btnDelete.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            btnAdd.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            btnCancel.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
        }
        /// <summary>
        /// Runs on a pool thread. It repeats until the file name matches no listed attachment. Each
        /// time a name matches, the user chooses on the UI thread. A result starting with true ends
        /// the import and restores the UI. Otherwise the returned path of a renamed temp copy is
        /// checked again.
        /// </summary>
        private void checkDupAndAddFile(object obj)
        {
            string filename = (string)obj;

            while (true)
            {
                utils.Log.LogMessage("exam.client.attach", utils.LogLevel.DEBUG, "checkdupandaddfile");

                AttachmentItem dup = IsDuplicateFileName(filename);
                if (dup == null)
                {
                    utils.Log.LogMessage("exam.client.attach", utils.LogLevel.DEBUG, "thread off");

                    // no dup - carry on.
                    ThreadedAddFile(filename);

                        utils.Log.LogMessage("exam.client.attach", utils.LogLevel.DEBUG, "return");

                        // nothing to wait for so get out.
                    return;
                }
                
                utils.Log.LogMessage("exam.client.attach", utils.LogLevel.DEBUG, "is duplicate");

                // is dup. do we have an image of the dup, if not get it.
                if (!requestedImgs.Contains(dup.GetID()))
                {
                    RequestThumbnails(new List<uint>() { dup.GetID() });
                }
                // show dialog allowing user to rename or cancel
                object ostatus = Invoke(new delItemLocString(showDuplicateDialog), dup, filename);
                object[] returnStatus = (object[])ostatus;
                if ((bool)returnStatus[0])
                {
                    // cancel
                    updateItemPanelWithNewItem(null);
                    return;
                }
                else
                {
                    // keep going round until a non dup is found.
                    filename = (string)returnStatus[1];
                }
            }
        }

        /// <summary>
        /// Runs on the UI thread. It reads the new file to build its thumbnail and shows it beside
        /// the existing one. Yes copies the file under the chosen name into the temp folder and
        /// returns {false, newPath}. No selects the existing item. Any other result, or a read or
        /// copy failure, returns {true}.
        /// </summary>
        private object[] showDuplicateDialog(AttachmentItem item, string filename)
        {
            AttachmentItem newfile = new AttachmentItem();
            newfile.AttachType = AttachmentTypeFromExtension(filename);
            newfile.FileName = filename;
            object oStatus = ClientShell.imperosonateIfneeded();
            try
            {
                newfile.readInFile(filename);
            }
            catch (Exception ex)
            {
                utils.Log.LogMessage("exam.client.attachdialog", utils.LogLevel.ERROR, "Exception when reading duplicate file ex=" + ex.ToString());
                return new object[] { true };
            }
            finally
            {
                ClientShell.unimperosonateIfneeded(oStatus);
            }
            ClientExam.GeneralUseControls.ImageChoiceDialogBox dlg = new ClientExam.GeneralUseControls.ImageChoiceDialogBox(itemPanel1.LargeImageList.Images[item.GetID() + ""], newfile.getThumbnailIcon(), Path.GetFileNameWithoutExtension(filename));
            DialogResult res = dlg.ShowDialog(this);
            switch (res)
            {
                case DialogResult.Yes:
                    // For "C:\x\cat.png" renamed "dog", the extension is missing and appended,
                    // giving the temp folder path plus "dog.png"; GetTempPath ends in a separator,
                    // so plain concatenation forms a valid path.
                    string name = Path.GetTempPath() + dlg.getNewName();
                    if (!(name.EndsWith(Path.GetExtension(filename))))
                    {
                        name = name + Path.GetExtension(filename);

                    }
                    try
                    {
                        oStatus = ClientShell.imperosonateIfneeded();
                        try
                        {
                            // Overwrites any file already at the temp path with that name.
                            File.Copy(filename, name, true);
                        }
                        finally
                        {
                            ClientShell.unimperosonateIfneeded(oStatus);
                        }
                        filename = name;
                        return new object[] { false, filename };
                    }
                    catch (Exception ex)
                    {
                        utils.Log.LogMessage("exam.client.attachdialog", utils.LogLevel.ERROR, "Exception when copying newnamed file ex="+ex.ToString());
                    }
                    // A failed copy falls through to the {true} result, which ends the import.
                    break;
                case DialogResult.No:
                    // select the existing item so the user can view it
                    foreach (ListViewItem lv in itemPanel1.Items)
                    {
                        if ((uint)lv.Tag == item.GetID())
                        {
                            lv.Selected = true;
                            itemPanel1.Select();
                            break;
                        }
                    }
                    break;
            }
            return new object[] { true };
        }

        /// <summary>
        /// Compares each stored FileName with the name part of the path, using ordinal,
        /// case-sensitive equality. "C:\a\Cat.png" does not match a stored "cat.png". The first
        /// match found is returned.
        /// </summary>
        private AttachmentItem IsDuplicateFileName(string filename)
        {
            foreach (KeyValuePair<uint, AttachmentItem> kvp in attItems)
            {
                string nameOnly = Path.GetFileName(filename);
                if (kvp.Value.FileName != null && kvp.Value.FileName.Equals(nameOnly))
                {
                    return kvp.Value;
                }
            }
            return null;
        }

        /// <summary>
        /// Reads the whole file, then hands it to the file store. Offline, with no shell, addFile
        /// is called directly. Otherwise a transfer server with progress, completion and exception
        /// handlers is placed on the shell for the duration of addFile, where CancelUploadThreaded
        /// can find and stop it. The handlers are then removed. The item reaches the panel only if
        /// no cancel happened meanwhile.
        /// </summary>
        private void ThreadedAddFile(object ofile)
        {
            if (ofile != null && ofile is string)
            {
                string filename = (string)ofile;
                utils.Log.LogMessage("exam.client.attach", utils.LogLevel.DEBUG,"threadedaddfile filename=" + filename);

                AttachmentItem attach = new AttachmentItem();
                attach.FileName = filename;
                // The type comes from the extension, not from the dialog type; "report.PDF"
                // becomes FileUpload.
                attach.AttachType = AttachmentTypeFromExtension(filename);
                utils.Log.LogMessage("exam.client.attach", utils.LogLevel.DEBUG,"reading in file=" + filename);

                object oStatus = ClientShell.imperosonateIfneeded();
                try
                {
                    attach.readInFile(filename);
                }
                catch (Exception ex)
                {
                    utils.Log.LogMessage("exam.client.attach", utils.LogLevel.ERROR,"attach dialog - Error reading in File={0} ex={1}", filename, ex.ToString());
                    // This MessageBoxEx is shown from the pool thread with no owner window. The
                    // upload UI is restored on this path.
                    MessageBoxEx.Show(ClientExam.ClientShell.getLanguagePhrase("Error reading in file") + ". " + ClientExam.ClientShell.getLanguagePhrase("If its a network location please copy the file to your desktop and try again"), ClientExam.ClientShell.getLanguagePhrase("Error reading in file"));
                    // Restores the layout and buttons so the dialog leaves upload mode after a
                    // failed read.
                    updateItemPanelWithNewItem(null);
                    return;
                }
                finally
                {
                    ClientShell.unimperosonateIfneeded(oStatus);
                }

                    utils.Log.LogMessage("exam.client.attach", utils.LogLevel.DEBUG,"create Server for addFile");

                    // spin up file server

                    if (((ClientExamMassStore)massStore).ClientShell == null)
                    {
                        utils.Log.LogMessage("exam.client.attach", utils.LogLevel.DEBUG,"ClientShell = null - must be offline.");

                        utils.Log.LogMessage("exam.client.attach", utils.LogLevel.DEBUG,"updating in massstore");

                        massStore.getFileStore().addFile(attach);
                    }
                    else
                    {

                        ((ClientExamMassStore)massStore).ClientShell.fileSvrSetup = true;
                        ((ClientExamMassStore)massStore).ClientShell.m_FileSvr = new FileTransferServer.Server();
                        ((ClientExamMassStore)massStore).ClientShell.m_FileSvr.TheProgressDelegate += new FileTransferServer.ProgressDelegate(ProgressUpdate);
                        ((ClientExamMassStore)massStore).ClientShell.m_FileSvr.TheFileCompleteDelegate += new FileTransferServer.FileCompleteDelegate(FileComplete);
                        ((ClientExamMassStore)massStore).ClientShell.m_FileSvr.SetExceptionHandlerDelegate(new ExceptionHandlerDelegate(fileTransferException));

                        utils.Log.LogMessage("exam.client.attach", utils.LogLevel.DEBUG,"updating in massstore");

                        massStore.getFileStore().addFile(attach);

                        utils.Log.LogMessage("exam.client.attach", utils.LogLevel.DEBUG,"Finished updating in massstore");

                        ((ClientExamMassStore)massStore).ClientShell.fileSvrSetup = false;
                        // The shell's server may already be null if a cancel detached it during
                        // addFile. Removing a new delegate instance works because delegates
                        // compare by target and method.
                        var fileSvr = ((ClientExamMassStore)massStore).ClientShell.m_FileSvr;
                        if (fileSvr != null)
                        {
                            fileSvr.TheProgressDelegate -= new FileTransferServer.ProgressDelegate(ProgressUpdate);
                            fileSvr.TheFileCompleteDelegate -= new FileTransferServer.FileCompleteDelegate(FileComplete);
                            ((ClientExamMassStore)massStore).ClientShell.m_FileSvr = null;
                        }
                    }
                    // After a cancel, CancelUpload has already restored the UI, so the item is not
                    // added.
                    if (!cancelled)
                    {

                        utils.Log.LogMessage("exam.client.attach", utils.LogLevel.TRACE,"add thumb to panel and show panel");

                        updateItemPanelWithNewItem(attach);
                    }
            }
        }

        /// <summary>
        /// Marshals through uploadProgress, then fills the bar and puts the error text on it.
        /// </summary>
        void fileTransferException(Exception ex)
        {
            if (uploadProgress.InvokeRequired)
            {
                uploadProgress.BeginInvoke(new delException(fileTransferException), ex);
                return;
            }

            utils.Log.LogMessage("exam.client.attach", utils.LogLevel.ERROR,"filetrtansfer Exception ex={0}", ex.ToString());
            uploadProgress.Value = 100;
            uploadProgress.Text = ClientShell.getLanguagePhrase("There was an Exception uploading the file");
        }
        void FileComplete(string filename)
        {
            if (uploadProgress.InvokeRequired)
            {
                uploadProgress.BeginInvoke(new delstring(FileComplete), filename);
                return;
            }

            utils.Log.LogMessage("exam.client.attach", utils.LogLevel.DEBUG,"Finished updating fileComplete filename={0}", filename);

            uploadProgress.Value = 100;
        }

        /// <summary>
        /// Percentage of bytes sent; for example, 256 of 1024 gives 25.0, truncated to 25 for the
        /// bar.
        /// </summary>
        void ProgressUpdate(long current, long target)
        {
            if (uploadProgress.InvokeRequired)
            {

                uploadProgress.BeginInvoke(new dellonglong(ProgressUpdate), current, target);
                return;
            }
            double dpercent = ((double)current / (double)target) * 100.0;

            utils.Log.LogMessage("exam.client.attach", utils.LogLevel.DEBUG,"progress updating value={0}", dpercent);

            // Update the GUI mark2
            uploadProgress.Value = (int)dpercent;
        }
        /// <summary>
        /// Ends upload mode on success, cancel or failure. It shrinks the height to
        /// btnImport.Bottom + 8, hides the bar and re-enables the buttons. Given an item, it
        /// registers the item's id in every collection and selects it.
        /// </summary>
        private void updateItemPanelWithNewItem(AttachmentItem it)
        {
            if (_ctrlParent.InvokeRequired)
            {
                _ctrlParent.BeginInvoke(new DELupdateItemPanelWithNewItem(updateItemPanelWithNewItem), it);
                return;
            }
            removeBottomAnchor();
            ClientSize = new Size(ClientSize.Width, btnImport.Bottom + 8);
            uploadProgress.Visible = false;
            addBottomAnchor();
            btnImport.Enabled = true;
            btnDelete.Enabled = true;
            btnAdd.Enabled = true;
            if (it != null)
            {
                DctImages.Add(it.GetID());
                // The thumbnail comes from the item itself, so the id is added to requestedImgs
                // and never fetched from the store.
                itemPanel1.LargeImageList.Images.Add(it.GetID()+"",it.getThumbnailIcon());
                attItems.Add(it.GetID(), it);
                requestedImgs.Add(it.GetID());
                
                ListViewItem li = new ListViewItem(it.FileName, it.GetID() + "");
                li.Tag = it.GetID();
                li.Selected = true;
                itemPanel1.Items.Add(li);
                itemPanel1.Select();
            }
        }

        private void btnDelete_Click(object sender, EventArgs e)
        {
            deleteSelectedItem();
        }

        /// <summary>
        /// Confirms with the file name shown, then removes the item on a pool thread; nothing
        /// happens with no selection.
        /// </summary>
        private void deleteSelectedItem()
        {
            if (itemPanel1.SelectedItems.Count > 0)
            {
                ListViewItem li = itemPanel1.SelectedItems[0];
                li.EnsureVisible();

                uint id = (uint)li.Tag;
                AttachmentItem attach = attItems[id];

                if (MessageBoxEx.Show(this, string.Format("{0}\n{1}",attach.FileName, ClientExam.ClientShell.getLanguagePhrase("Are You Sure?")), ClientExam.ClientShell.getLanguagePhrase("Delete Attachment "), MessageBoxButtons.YesNo) == DialogResult.Yes)
                {
                    ThreadPool.QueueUserWorkItem(ThreadedRemoveFile, id);
                }
            }
        }

        /// <summary>
        /// The panel entry is removed only when the store reports success; otherwise the user is
        /// told the file is in use.
        /// </summary>
        private void ThreadedRemoveFile(object obj)
        {
            if (obj != null && obj is uint)
            {
                if (((ClientExamMassStore)massStore).removeFile((uint)obj))
                {

                    removeItemFromItemsPanel(obj);
                    return;
                }
                else
                {
                    tellUserCannotDeleteFile(new object());
                }
            }
        }

        /// <summary>
        /// Drops the id from every collection and the image list, then removes its list entry. It
        /// rechecks visible thumbnails afterwards, since the removal can bring other items into
        /// view.
        /// </summary>
        private void removeItemFromItemsPanel(object obj)
        {
            if (_ctrlParent.InvokeRequired)
            {
                _ctrlParent.BeginInvoke(new Action<object>(removeItemFromItemsPanel), obj);
                return;
            }

            if (obj != null && obj is uint)
            {
                uint uiD = (uint)obj;
                DctImages.Remove(uiD);
                itemPanel1.LargeImageList.Images.RemoveByKey("" + uiD);
                attItems.Remove(uiD);
                requestedImgs.Remove(uiD);

                foreach (ListViewItem litemPanel1 in itemPanel1.Items)
                {
                    if ((uint)litemPanel1.Tag == uiD)
                    {
                        itemPanel1.Items.Remove(litemPanel1);
                    }
                }
                CheckAndUpdateThumbs();
            }
        }

        private void tellUserCannotDeleteFile(object obj)
        {
            if (_ctrlParent.InvokeRequired)
            {
                _ctrlParent.BeginInvoke(new Action<object>(tellUserCannotDeleteFile), new object());
                return;
            }
            MessageBoxEx.Show(this, ClientExam.ClientShell.getLanguagePhrase("is currently in use in a Question(s)"), ClientExam.ClientShell.getLanguagePhrase("Cannot Delete File"), MessageBoxButtons.OK);
        }

        private void itemPanel1_SelectedIndexChanged(object sender, EventArgs e)
        {
            selectItem();
        }

        /// <summary>
        /// For images, shows the stored width and height. For any other type, clears the label.
        /// Exceptions from either branch are logged at trace level and ignored.
        /// </summary>
        private void selectItem()
        {
            if (itemPanel1.SelectedItems.Count > 0)
            {

                ListViewItem li = itemPanel1.SelectedItems[0];
                AttachmentItem it = attItems[(uint)li.Tag];

                if (it.AttachType != AttachmentType.Image)
                {
                    try
                    {
                        lblImageInfo.Text = "";
                    }
                    catch (Exception e)
                    {
                        utils.Log.LogMessage("exam.client.editattachselectdialog", utils.LogLevel.TRACE, "exception in itemPanel1_SelectedIndexChanged attach !image error={0}",e);
                    }
                }
                else
                {
                    try
                    {
                        lblImageInfo.Text = string.Format("{0} {1} {2} {3}", ClientShell.getLanguagePhrase("Width"), it.size.Width, ClientShell.getLanguagePhrase("Height"), it.size.Height);
                    }
                    catch (Exception ex)
                    {
                        utils.Log.LogMessage("exam.client.editattachselectdialog", utils.LogLevel.TRACE, "exception in itemPanel1_SelectedIndexChanged attach is image error={0}", ex);
                    }
                }

            }

        }

        /// <summary>
        /// Lowercases the extension and drops its dot, so "photo.JPG" becomes "jpg" and maps to
        /// Image. Any other extension, or none, gives FileUpload.
        /// </summary>
        static AttachmentType AttachmentTypeFromExtension(string filename)
        {
            string ext = Path.GetExtension(filename).ToLowerInvariant();
            if (!string.IsNullOrEmpty(ext))
            {
                switch (ext.Substring(1))
                {
                    case "jpg":
                    case "jpeg":
                    case "gif":
                    case "png":
                    case "bmp":
                    case "tga":
                    case "tif":
                    case "tiff":

                        return AttachmentType.Image;
                }
            }
            return AttachmentType.FileUpload;
        }

        private void itemPanel1_MouseWheel(object sender, MouseEventArgs e)
        {
            CheckAndUpdateThumbs();
        }

        private void itemPanel1_Scroll(object sender, ScrollEventArgs e)
        {
            CheckAndUpdateThumbs();
        }

        /// <summary>
        /// Queues thumbnail requests for newly visible items; nothing is queued while the panel is
        /// hidden or has no candidates.
        /// </summary>
        private void CheckAndUpdateThumbs()
        {
            if (itemPanel1.Visible)
            {
                List<uint> oindices = GetIndexes(itemPanel1);
                if (oindices.Count > 0)
                {
                    ThreadPool.QueueUserWorkItem(RequestThumbnails, oindices);
                }
            }
        }


        /// <summary>
        /// Returns store ids, not positions, of items that are in view, not yet requested and
        /// present in DctImages.
        /// </summary>
        List<uint> GetIndexes(ListView vv)
        {
            List<uint> uiIndexes = new List<uint>();
            for (int i = 0; i < vv.Items.Count; i++)
            {
                ListViewItem li = vv.Items[i];
                uint uID = (uint)li.Tag;
                if (!requestedImgs.Contains(uID))
                {
                    if (vv.GetItemRect(i).IntersectsWith(vv.ClientRectangle))
                    {
                        if (DctImages.Contains(uID))
                        {
                            uiIndexes.Add(uID);
                        }
                    }
                }
            }
            return uiIndexes;
        }

        /// <summary>
        /// Delete, Enter and Escape act on the list directly: delete with confirmation, add the
        /// selection, or close with Cancel.
        /// </summary>
        private void itemPanel1_PreviewKeyDown(object sender, PreviewKeyDownEventArgs e)
        {
            switch (e.KeyCode)
            {
                case Keys.Delete:
                    deleteSelectedItem();
                    break;
                case Keys.Enter :                    
                    TriggerAdd();
                    break;
                case Keys.Escape:
                    DialogResult = DialogResult.Cancel;
                    break;
            }
        }

        private void itemPanel1_ItemActivate(object sender, EventArgs e)
        {
            TriggerAdd();
        }

        private void itemPanel1_SizeChanged(object sender, EventArgs e)
        {
            CheckAndUpdateThumbs();
        }

        /// <summary>
        /// Only a user-initiated close during an upload is questioned. Yes cancels the upload on
        /// the pool and lets the form close; No keeps the form open.
        /// </summary>
        private void EditAttachSelectDialog_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (uploadProgress.Visible && e.CloseReason == CloseReason.UserClosing)
            {
                string toshow = ClientShell.getLanguagePhrase("In Progress");

                if (MessageBoxEx.Show(this, toshow + " " + ClientShell.getLanguagePhrase("Would you like to Cancel the Upload?"), toshow, MessageBoxButtons.YesNo) == DialogResult.Yes)
                {
                    ThreadPool.QueueUserWorkItem(CancelUploadThreaded);
                }
                else
                {
                    e.Cancel = true;
                }
            }
        }

        #region designer

        private System.ComponentModel.IContainer components = null;
        private ClientExam.UserControls.MyListView itemPanel1;
        private DevComponents.DotNetBar.ButtonX btnAdd;
        private DevComponents.DotNetBar.ButtonX btnCancel;
        private DevComponents.DotNetBar.ButtonX btnImport;
        private DevComponents.DotNetBar.ButtonX btnDelete;
        private DevComponents.DotNetBar.Controls.ProgressBarX uploadProgress;
        private DevComponents.DotNetBar.LabelX lblImageInfo;

        /// <summary>
        /// Disposes the designer container, which holds only components registered with it.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Buttons sit at y 360 in a client area 394 high, so the progress bar at y 398 stays
        /// off-screen until an import grows the form.
        /// </summary>
        private void InitializeComponent()
        {
            this.btnAdd = new DevComponents.DotNetBar.ButtonX();
            this.btnCancel = new DevComponents.DotNetBar.ButtonX();
            this.btnImport = new DevComponents.DotNetBar.ButtonX();
            this.btnDelete = new DevComponents.DotNetBar.ButtonX();
            this.itemPanel1 = new ClientExam.UserControls.MyListView();
            this.uploadProgress = new DevComponents.DotNetBar.Controls.ProgressBarX();
            this.lblImageInfo = new DevComponents.DotNetBar.LabelX();
            this.SuspendLayout();
            // 
            // btnAdd
            // 
            this.btnAdd.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnAdd.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnAdd.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnAdd.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnAdd.Location = new System.Drawing.Point(501, 360);
            this.btnAdd.Name = "btnAdd";
            this.btnAdd.Size = new System.Drawing.Size(104, 32);
            this.btnAdd.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnAdd.TabIndex = 1;
            this.btnAdd.Text = "Add";
            this.btnAdd.Click += new System.EventHandler(this.btnAdd_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnCancel.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnCancel.Location = new System.Drawing.Point(613, 360);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(104, 32);
            this.btnCancel.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnCancel.TabIndex = 2;
            this.btnCancel.Text = "Cancel";
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnImport
            // 
            this.btnImport.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnImport.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btnImport.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnImport.Location = new System.Drawing.Point(8, 360);
            this.btnImport.Name = "btnImport";
            this.btnImport.Size = new System.Drawing.Size(83, 32);
            this.btnImport.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnImport.TabIndex = 3;
            this.btnImport.Text = "import";
            this.btnImport.Click += new System.EventHandler(this.btnImport_Click);
            // 
            // btnDelete
            // 
            this.btnDelete.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnDelete.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btnDelete.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnDelete.Location = new System.Drawing.Point(100, 360);
            this.btnDelete.Name = "btnDelete";
            this.btnDelete.Size = new System.Drawing.Size(83, 32);
            this.btnDelete.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnDelete.TabIndex = 3;
            this.btnDelete.Text = "delete";
            this.btnDelete.Click += new System.EventHandler(this.btnDelete_Click);
            // 
            // itemPanel1
            // 
            this.itemPanel1.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.itemPanel1.HideSelection = false;
            this.itemPanel1.Location = new System.Drawing.Point(0, 0);
            this.itemPanel1.MultiSelect = false;
            this.itemPanel1.Name = "itemPanel1";
            this.itemPanel1.Size = new System.Drawing.Size(725, 352);
            this.itemPanel1.TabIndex = 0;
            this.itemPanel1.Text = "itemPanel1";
            this.itemPanel1.TileSize = new System.Drawing.Size(64, 48);
            this.itemPanel1.UseCompatibleStateImageBehavior = false;
            this.itemPanel1.Scroll += new System.Windows.Forms.ScrollEventHandler(this.itemPanel1_Scroll);
            this.itemPanel1.ItemActivate += new System.EventHandler(this.itemPanel1_ItemActivate);
            this.itemPanel1.SelectedIndexChanged += new System.EventHandler(this.itemPanel1_SelectedIndexChanged);
            this.itemPanel1.SizeChanged += new System.EventHandler(this.itemPanel1_SizeChanged);
            this.itemPanel1.PreviewKeyDown += new System.Windows.Forms.PreviewKeyDownEventHandler(this.itemPanel1_PreviewKeyDown);
            // 
            // uploadProgress
            // 
            this.uploadProgress.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.uploadProgress.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.uploadProgress.Location = new System.Drawing.Point(8, 398);
            this.uploadProgress.Name = "uploadProgress";
            this.uploadProgress.Size = new System.Drawing.Size(709, 36);
            this.uploadProgress.TabIndex = 8;
            this.uploadProgress.Text = "progressBarX1";
            this.uploadProgress.Visible = false;
            // 
            // lblImageInfo
            // 
            this.lblImageInfo.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.lblImageInfo.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblImageInfo.Location = new System.Drawing.Point(191, 361);
            this.lblImageInfo.Name = "lblImageInfo";
            this.lblImageInfo.Size = new System.Drawing.Size(302, 31);
            this.lblImageInfo.TabIndex = 7;
            this.lblImageInfo.TextAlignment = System.Drawing.StringAlignment.Center;
            // 
            // EditAttachSelectDialog
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.ClientSize = new System.Drawing.Size(725, 394);
            this.Controls.Add(this.uploadProgress);
            this.Controls.Add(this.lblImageInfo);
            this.Controls.Add(this.btnDelete);
            this.Controls.Add(this.btnImport);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnAdd);
            this.Controls.Add(this.itemPanel1);
            this.DoubleBuffered = true;
            this.MinimumSize = new System.Drawing.Size(604, 219);
            this.Name = "EditAttachSelectDialog";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "EditAttachSelectDialog";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.EditAttachSelectDialog_FormClosing);
            this.ResumeLayout(false);

        }

        #endregion
    }
}
