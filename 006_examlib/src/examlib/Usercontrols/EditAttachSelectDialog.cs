/*
 * A modal WinForms dialog that lists the attachments held in the exam mass store's file store,
 * lets the user pick one, import a new file or delete one, and reports the chosen id through
 * FileID. The list is loaded on a pool thread and filled in on the UI thread with hourglass
 * placeholders. Real thumbnails are then fetched in the background only for items on screen, and
 * requestedImgs keeps each id from being fetched twice. Importing checks the file's size and name,
 * then reads and adds it on a pool thread, uploading through a FileTransferServer when a
 * ClientShell is present and showing progress in a bar that grows the form. The methods that
 * change controls on behalf of pool threads first check InvokeRequired and post themselves back to
 * the UI thread.
 */
#region Using



using System;

using System.Collections.Generic;

using System.ComponentModel;

using System.Drawing;

using System.Threading;

using System.Windows.Forms;

using ClientExam;

using LanviRo;

using DevComponents.DotNetBar;



using clientstores;

using stores;



using examdata;

using examdata.client.examProperties;

using examdata.client.examProperties.answers;



using ClientExam.GeneralUseControls;

using utils;

#endregion



namespace examlib.UserControls

{

    public class EditAttachSelectDialog : Office2007Form
    {
        /// <summary>
        /// Kind of attachment the dialog works with: it filters the summaries asked of the file
        /// store and picks the open-file filter on import. ANY unless the constructor says
        /// otherwise.
        /// </summary>
        private AttachmentType _DialogType = AttachmentType.ANY;

        /// <summary>
        /// Source of summaries and thumbnails and target of adds and removals; the upload, cancel
        /// and delete paths cast it to ClientExamMassStore, so those paths need that concrete type.
        /// </summary>
        private IExamMassStore massStore;

        /// <summary>
        /// Ids of the attachments the dialog knows about; GetIndexes only requests thumbnails for
        /// ids in this list. It is rebuilt on each load, grown on import and shrunk on delete.
        /// </summary>
        private List<uint> DctImages = new List<uint>();

        /// <summary>
        /// Attachment details by id, read for duplicate name checks, the delete prompt and the size
        /// label.
        /// </summary>
        private Dictionary<uint, AttachmentItem> attItems = new Dictionary<uint, AttachmentItem>();

        /// <summary>
        /// Held while PopulateFromList rebuilds the list view items and picks the visible ones.
        /// </summary>
        private object oLockUI = new object();

        /// <summary>
        /// Control whose thread UI updates are posted to through InvokeRequired and BeginInvoke.
        /// </summary>
        private Control _ctrlParent = null;

        /// <summary>
        /// Ids whose thumbnails have been asked for, are being fetched or came with a freshly
        /// imported item; filtering on it stops repeat fetches as the user scrolls. Cleared on each
        /// reload.
        /// </summary>
        private List<uint> requestedImgs = new List<uint>();

        /// <summary>
        /// Serialises RequestThumbnails so that checking requestedImgs and adding to it happen as
        /// one step across pool threads.
        /// </summary>
        private object oLockRequestThumbs = new object();

        /// <summary>
        /// Open-file filter for image dialogs; its extensions are the same set
        /// AttachmentTypeFromExtension treats as images.
        /// </summary>
        private const string imageFilter = @"Images|*.jpg;*.jpeg;*.gif;*.png;*.bmp;*.tga;*.tif;*.tiff";



        #region Constructor and dispose

        /// <summary>
        /// Stores the parent control and the store before building the controls, localises the
        /// title and button texts and hooks the mouse wheel, which InitializeComponent does not
        /// wire. Passing a plain object rather than a uint to the first load means no item is
        /// preselected.
        /// </summary>
        public EditAttachSelectDialog(Control ctrlParent, IExamMassStore p_massStore, AttachmentType DialogType)

        {

            this._ctrlParent = ctrlParent;

            massStore = p_massStore;

            this._DialogType = DialogType;

            InitializeComponent();
            this.Text = "Taltetra - " + ClientShell.getLanguagePhrase("Add / Import Attachment");
            Icon = ClientExam.Properties.Resources.taltetraIcon;
            btnAdd.Text = ClientShell.getLanguagePhrase("Add");
            btnCancel.Text = ClientShell.getLanguagePhrase("Cancel");
            btnImport.Text = ClientShell.getLanguagePhrase("Import");
            btnDelete.Text = ClientShell.getLanguagePhrase("Delete");
            itemPanel1.MouseWheel += itemPanel1_MouseWheel;

            getSummaryListAndDisplay(new object());

        }
        #endregion

        /// <summary>
        /// Resets the list, the attachment cache and the image list on the UI thread, then queues
        /// the store query so the dialog stays responsive. A uint idToShow is selected once loaded;
        /// every image, placeholders included, is shown at 80 by 60.
        /// </summary>
        private void getSummaryListAndDisplay(object idToShow)

        {

            if (this._ctrlParent.InvokeRequired)

            {

                _ctrlParent.BeginInvoke(new Action<object>(getSummaryListAndDisplay), idToShow);

                return;

            }

            itemPanel1.Items.Clear();

            attItems.Clear();

            itemPanel1.LargeImageList = new ImageList();

            itemPanel1.LargeImageList.ImageSize = new Size(80, 60);

            ThreadPool.QueueUserWorkItem(ThreadedgetAttachmentList, idToShow);

        }



        /// <summary>
        /// Runs on a pool thread: fetches id to summary XML pairs of the dialog's type, resets the
        /// known ids and the requested-thumbnail set, records each id, and hands the pairs to
        /// PopulateFromList, which posts itself to the UI thread.
        /// </summary>
        private void ThreadedgetAttachmentList(object idToShow)

        {

            Dictionary<uint, string> lstXmls = massStore.getFileStore().GetSummaryXMLOfType((int)_DialogType);

            DctImages.Clear();

            requestedImgs.Clear();

            foreach (uint id in lstXmls.Keys)

            {

                DctImages.Add(id);

            }

            PopulateFromList(idToShow, lstXmls);
        }



        private delegate void delPopulateFromList(object idToShow, Dictionary<uint, string> itemsummary);

        /// <summary>
        /// Builds one list row per summary with an hourglass image, then queues thumbnail requests
        /// for the rows that are actually visible.
        /// </summary>
        private void PopulateFromList(object idToShow, Dictionary<uint, string> itemsummary)

        {

            if (this._ctrlParent.InvokeRequired)

            {

                _ctrlParent.BeginInvoke(new delPopulateFromList(this.PopulateFromList), idToShow, itemsummary);

                return;

            }

            lock (oLockUI)

            {

                List<uint> toBeRequested = new List<uint>();

                this.Enabled = true;

                // Setting Sorting before the rows are added makes the list view place each new row
                // in ascending text order, so rows end up ordered by file name.
                this.itemPanel1.Sorting = SortOrder.Ascending;

                this.itemPanel1.Sort();

                foreach (KeyValuePair<uint, string> pair in itemsummary)

                {

                    string key = string.Format("{0}", pair.Key);
                    // Each id gets the hourglass under its id as a string key, for example id 42
                    // under "42"; UpdateImagesOfIds later swaps in the thumbnail under the same
                    // key, so the row's image key stays valid.
                    itemPanel1.LargeImageList.Images.Add(key, ClientExam.Properties.Resources.Hourglass);
                    AttachmentItem item = AnswerUtils.populateAttachmentItemFromSummaryXML(pair.Value);
                    item.SetID(pair.Key);
                    Log.LogMessage("exam.client.filestore", LogLevel.debug, "dialog attach loaded id=" + pair.Key.ToString() + "itemid=" + item.GetID());

                    // Removing first lets a repeated id replace its entry instead of making
                    // Dictionary.Add throw.
                    if (attItems.ContainsKey(pair.Key))

                    {

                        attItems.Remove(pair.Key);

                    }

                    attItems.Add(pair.Key, item);

                    ListViewItem litem = new ListViewItem(item.FileName, key);
                    litem.Tag = pair.Key;

                    // The type test is needed because the constructor passes a plain object; only
                    // a uint equal to this key selects the row.
                    if (idToShow is uint && pair.Key == (uint)idToShow)

                    {

                        litem.Selected = true;

                    }



                    itemPanel1.Items.Add(litem);





                }

                // After all rows are laid out, only those whose icon rectangle overlaps the
                // visible area are queued; the rest keep the hourglass until scrolling, the wheel
                // or a resize calls CheckAndUpdateThumbs.
                foreach (ListViewItem it in this.itemPanel1.Items)

                {

                    if (it.GetBounds(ItemBoundsPortion.Icon).IntersectsWith(this.itemPanel1.ClientRectangle))
                        {

                            toBeRequested.Add((uint)it.Tag);

                        }

                }

                this.itemPanel1.Select();

                if (toBeRequested.Count > 0)

                {

                    ThreadPool.QueueUserWorkItem(RequestThumbnails, toBeRequested);

                }

            }

        }

        /// <summary>
        /// Runs on a pool thread under oLockRequestThumbs. Drops from the given list, in place,
        /// every id already in requestedImgs, records the rest before calling the store so a
        /// concurrent request skips them, then fetches their thumbnails. Example: ids {3, 5, 7}
        /// with 5 already requested fetches {3, 7}.
        /// </summary>
        private void RequestThumbnails(object ouiIDs)

        {

            lock (oLockRequestThumbs)

            {

                List<uint> ids = (List<uint>)ouiIDs;

                int i = 0;

                // The index only advances when an id is kept, because RemoveAt shifts the next id
                // into the current slot.
                while (i < ids.Count)

                {
                    if (requestedImgs.Contains(ids[i]))

                    {

                        ids.RemoveAt(i);

                    }

                    else

                    {

                        i++;

                    }

                }

                if (ids.Count > 0)

                {

					uint[] arUids = ids.ToArray();

					requestedImgs.AddRange(arUids);

					List<Image> images = massStore.getFileStore().GetThumbnails(arUids);

                    // If the store returns no images the ids stay marked as requested, so they are
                    // not asked for again until the next reload.
                    if (images.Count > 0)

                    {

                        UpdateImagesOfIds(arUids, images);

                        Thread.Sleep(10);

                    }

                }

            }

        }
        private object oUpdateImagesOfIdsLockMe = new object();
        private delegate void delUpdateImagesOfIds(uint[] ids, List<Image> imageList);
        /// <summary>
        /// Pairs ids[i] with imageList[i] by position, so the store must return thumbnails in the
        /// order requested. An existing key, usually the hourglass, is removed before re-adding so
        /// each key holds one image; Invalidate repaints the form.
        /// </summary>
        private void UpdateImagesOfIds(uint[] ids, List<Image> imageList)

        {

            if (this._ctrlParent.InvokeRequired)

            {

                _ctrlParent.BeginInvoke(new delUpdateImagesOfIds(UpdateImagesOfIds), ids, imageList);

                return;

            }

            lock (oUpdateImagesOfIdsLockMe)

            {

                for (int i = 0; i < ids.Length; i++)

                {

                    if (!itemPanel1.LargeImageList.Images.ContainsKey(ids[i].ToString()))

                    {

                        itemPanel1.LargeImageList.Images.Add(ids[i].ToString(), imageList[i]);

                    }

                    else

                    {

                        itemPanel1.LargeImageList.Images.RemoveByKey(ids[i].ToString());

                        itemPanel1.LargeImageList.Images.Add(ids[i].ToString(), imageList[i]);

                    }

                }

                Invalidate();

            }

        }



        private void btnAdd_Click(object sender, EventArgs e)

        {

            TriggerAdd();

        }



        /// <summary>
        /// FileID returns uint.MaxValue when nothing is selected. OK closes the modal dialog; None
        /// keeps it open, overriding the OK that btnAdd's designer DialogResult would otherwise
        /// give.
        /// </summary>
        private void TriggerAdd()

        {

            if (FileID != uint.MaxValue)

            {

                DialogResult = DialogResult.OK;

            }

            else

            {

                DialogResult = DialogResult.None;

            }

        }



        /// <summary>
        /// Set by CancelUploadThreaded and reset at the start of each import; ThreadedAddFile
        /// checks it after the store add so a cancelled upload is not put into the list.
        /// </summary>
        private bool cancelled = false;



        /// <summary>
        /// btnImport is disabled only while an import runs, so its state tells whether an upload is
        /// in progress: without one Cancel closes the dialog, with one it cancels the upload in the
        /// background and keeps the dialog open.
        /// </summary>
        private void btnCancel_Click(object sender, EventArgs e)

        {

            if (btnImport.Enabled)

            {

                DialogResult = DialogResult.Cancel;

            }

            else

            {

                ThreadPool.QueueUserWorkItem(CancelUploadThreaded);

            }

        }
        private delegate void delEmpty();
        /// <summary>
        /// Uses blocking Invoke, so the calling pool thread waits until the bar is reset and the
        /// layout restored.
        /// </summary>
        private void CancelUpload()
        {
            if (InvokeRequired)
            {
                Invoke(new delEmpty(CancelUpload)); return;
            }
            uploadProgress.Value = 0;
            updateItemPanelWithNewItem(null);
        }

        /// <summary>
        /// The flag is set first so ThreadedAddFile, once its addFile returns, skips adding the
        /// item; then the file store cancels the add, the transfer server is stopped and dropped
        /// from the shell, and the UI is restored. The casts need a ClientExamMassStore whose file
        /// store is a ClientFileStore.
        /// </summary>
        private void CancelUploadThreaded(object obj)

        {

            cancelled = true;



            ((ClientFileStore)((ClientExamMassStore)massStore).getFileStore()).CancelAddFile();

            ClientShell cancelShell = ((ClientExamMassStore)massStore).ClientShell;
            if (cancelShell != null && cancelShell.m_FileSvr != null)
            {
                cancelShell.m_FileSvr.Stop();

                cancelShell.m_FileSvr = null;
            }







            CancelUpload();

        }



        /// <summary>

        /// after dialog has finished check result to see what image the user chose.

        /// Match result to entry in the listview.

        /// </summary>

        public uint FileID

        {

            // Reads the id stored in the first selected row's Tag; the designer makes the list
            // single-select. uint.MaxValue is the no-selection value that TriggerAdd checks.
            get

            {

                if (itemPanel1.SelectedItems.Count > 0)

                {

                    return (uint)itemPanel1.SelectedItems[0].Tag;

                }

                return uint.MaxValue;

            }

        }



        /// <summary>
        /// The loop runs again only when the user picks an oversized file and then asks to choose
        /// another. Dialog types other than IMAGE and ANY keep the "*.*" filter.
        /// </summary>
        private void btnImport_Click(object sender, EventArgs e)

        {

            bool again = true;

            while (again)

            {

                again = false;

                string filename = null;

                string fileFilter = "*.*|*.*";

                switch (_DialogType)

                {

                    case AttachmentType.IMAGE:

                        fileFilter = imageFilter;

                        break;

                    case AttachmentType.ANY:

                        fileFilter = "All Files(*.*)|*.*";

                        break;

                }

                Log.LogMessage("exam.client.attach", LogLevel.trace, "opening fileDialog");

                // With a ClientShell the open dialog is shown through its Impersonate call and the
                // result is cast to the path; otherwise a local OpenFileDialog owned by this form
                // is used. A cancelled pick leaves filename null and ends the loop.
                if (((ClientExamMassStore)massStore).ClientShell != null)

                {

                    filename = (string)((ClientExamMassStore)massStore).ClientShell.Impersonate("User_Open", fileFilter);

                }

                else

                {

                    OpenFileDialog dlgOpen = new OpenFileDialog();

                    dlgOpen.Filter = fileFilter;

                    if (dlgOpen.ShowDialog(this) == DialogResult.OK)

                    {

                        filename = dlgOpen.FileName;

                    }

                }

                if (!string.IsNullOrEmpty(filename))

                {

                    Log.LogMessage("exam.client.attach", LogLevel.trace, "got fileDialog selected");

                    // The length starts at the limit so only a successful read can pass the size
                    // check. The read runs under impersonation, undone in finally even when the
                    // catch breaks out of the loop.
                    long length = StaticValues.MaxFileSize;

                    object o = ClientShell.imperosonateIfneeded();

                    try

                    {

                        Log.LogMessage("exam.client.attach", LogLevel.debug, "checking filelength");

                        System.IO.FileInfo fi = new System.IO.FileInfo(filename);

                        length = fi.Length;

                    }

                    catch (Exception ex)

                    {

                        Log.LogMessage("exam.client.attach", LogLevel.error, "attach dialog - Error reading length File={0} ex={1}", filename, ex.ToString());

                        MessageBoxEx.Show(ClientShell.getLanguagePhrase("Error reading in file") + ". " + ClientShell.getLanguagePhrase("If its a network location please copy the file to your desktop and try again"), ClientShell.getLanguagePhrase("Error reading in file"));
                        break;

                    }

                    finally

                    {

                        ClientShell.unimperosonateIfneeded(o);
                    }

                    Log.LogMessage("exam.client.attach", LogLevel.debug, "thread off to read in file={0}", filename);

                    // The limit is strict: a file of exactly MaxFileSize is refused.
                    if (length < StaticValues.MaxFileSize)

                    {

                        btnImport.Enabled = false;

                        btnDelete.Enabled = false;

                        btnAdd.Enabled = false;

                        // Bottom anchors are dropped while resizing so the taller form does not
                        // push the bottom-anchored controls down, then restored. With the designer
                        // layout btnImport.Bottom is 392, so the client grows to 392 + 36 + 8 =
                        // 436 to fit the bar below the buttons.
                        removeBottomAnchor();

                        this.ClientSize = new Size(this.ClientSize.Width, (btnImport.Bottom + uploadProgress.Height) + 8);

                        addBottomAnchor();

                        uploadProgress.Value = 0;

                        uploadProgress.Visible = true;

                        // Reset before queuing so an earlier cancel cannot suppress this import;
                        // the disabled buttons make Cancel mean cancel the upload.
                        cancelled = false;



						ThreadPool.QueueUserWorkItem(checkDupAndAddFile, filename);

                        // Leaves the loop; the rest of the import happens on the pool thread.
                        return;

                    }

                    else

                    {

                        // The limit is shown in megabytes via clsUtils.ConvertBytestoMB; answering
                        // Yes reopens the picker.
                        string message = string.Format(ClientShell.getLanguagePhrase("The File You selected is over the individual file size limit,") + " ({0}Mb)" + ClientShell.getLanguagePhrase("please pick a smaller file") + "\r\n" + ClientShell.getLanguagePhrase("Would you like to pick another file?"), clsUtils.ConvertBytestoMB(StaticValues.MaxFileSize));

                        string sCaption = ClientShell.getLanguagePhrase("Size Limit Exceded");

                        if (MessageBoxEx.Show(this, message, sCaption, MessageBoxButtons.YesNo) == DialogResult.Yes)

                        {

                            again = true;

                        }

                    }

                }

            }

        }



        /// <summary>
        /// Anchors every control to the top only, so a change of ClientSize leaves them where they
        /// are.
        /// </summary>
        private void removeBottomAnchor()

        {

            itemPanel1.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;

            lblImageInfo.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;

            uploadProgress.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;

            btnImport.Anchor = AnchorStyles.Top | AnchorStyles.Left;

            btnDelete.Anchor = AnchorStyles.Top | AnchorStyles.Left;

            btnAdd.Anchor = AnchorStyles.Top | AnchorStyles.Right;

            btnCancel.Anchor = AnchorStyles.Top | AnchorStyles.Right;

        }



        /// <summary>
        /// Puts back the designer anchors so later user resizing moves the buttons, label and bar
        /// with the bottom edge and stretches the list.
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
        /// Pool-thread loop: if no known attachment has the same name, the file is added. Otherwise
        /// the existing item's thumbnail is requested, synchronously on this thread, and
        /// showDuplicateDialog runs on the UI thread through blocking Invoke. A true first result
        /// ends the import and restores the UI; false gives the path of a renamed temp copy, which
        /// is checked again because the new name may clash too.
        /// </summary>
        private void checkDupAndAddFile(object obj)

        {

            string filename = (string)obj;

            while (true)

            {

                Log.LogMessage("exam.client.attach", LogLevel.debug, "checkdupandaddfile");

                AttachmentItem itemDuplicate = IsDuplicateFileName(filename);

                if (itemDuplicate == null)

                {

                    Log.LogMessage("exam.client.attach", LogLevel.debug, "thread off");

                    ThreadedAddFile(filename);

                    Log.LogMessage("exam.client.attach", LogLevel.debug, "return");

                    return;

                }

                Log.LogMessage("exam.client.attach", LogLevel.debug, "is duplicate");

                if (!requestedImgs.Contains(itemDuplicate.GetID()))

                {

                    RequestThumbnails(new List<uint>() { itemDuplicate.GetID() });

                }

                object o = Invoke(new delItemLocString(showDuplicateDialog), itemDuplicate, filename);

                if ((bool)((object[])o)[0])

                {

                    updateItemPanelWithNewItem(null);

                    return;

                }

                filename = (string)((object[])o)[1];

            }

        }



        private delegate object[] delItemLocString(AttachmentItem item, string filename);

        /// <summary>
        /// Reads the new file to get its thumbnail and shows it beside the existing item's current
        /// image. Returns {false, path} only after a successful rename copy; a read error, No, any
        /// other result or a failed copy all return {true}.
        /// </summary>
        private object[] showDuplicateDialog(AttachmentItem item, string filename)

        {

            AttachmentItem newItem = new AttachmentItem();

            newItem.AttachType = AttachmentTypeFromExtension(filename);

            newItem.FileName = filename;

            object o = ClientShell.imperosonateIfneeded();

            try

            {

                try
                {
                    newItem.readInFile(filename);
                }
                catch (Exception ex)
                {
                    Log.LogMessage("exam.client.attach", LogLevel.error, "attach dialog - Error reading in File={0} ex={1}", filename, ex.ToString());
                    MessageBoxEx.Show(ClientShell.getLanguagePhrase("Error reading in file") + ". " + ClientShell.getLanguagePhrase("If its a network location please copy the file to your desktop and try again"), ClientShell.getLanguagePhrase("Error reading in file"));
                    return new object[] { true };
                }

            }

            finally

            {

                ClientShell.unimperosonateIfneeded(o);

            }

            ImageChoiceDialogBox dlg = new ImageChoiceDialogBox(itemPanel1.LargeImageList.Images[item.GetID().ToString()], newItem.getThumbnailIcon(), System.IO.Path.GetFileNameWithoutExtension(filename));

            DialogResult imgDlg = dlg.ShowDialog(this);

            switch (imgDlg)

            {

                case DialogResult.Yes:

                    // Yes places the user's new name in the temp folder and appends the original
                    // extension unless the name already ends with it. Example: "C:\pics\cat.png"
                    // with name "cat2" gives temp + "cat2.png"; "cat2.png" is kept as is. The
                    // check is case-sensitive, so "cat2.PNG" gets ".png" appended.
                    string newpath = System.IO.Path.GetTempPath() + dlg.getNewName();

                    if (!newpath.EndsWith(System.IO.Path.GetExtension(filename)))

                        newpath += System.IO.Path.GetExtension(filename);



                    try

                    {

                        o = ClientShell.imperosonateIfneeded();

                        try

                        {

                            // Overwrite is on so a temp file left with the same name is replaced.
                            System.IO.File.Copy(filename, newpath, true);

                        }

                        finally

                        {

                            ClientShell.unimperosonateIfneeded(o);
                        }

                        filename = newpath;

                        return new object[] {false, filename };

                    }

                    catch (Exception ex)
                    {

                        Log.LogMessage("exam.client.attachdialog", LogLevel.error, "Exception when copying newnamed file ex=" + ex.ToString());
                    }

                    // A failed copy falls through to the {true} result, so the import is
                    // abandoned.
                    break;



                case DialogResult.No:

                    // No keeps the existing attachment and selects its row, so Add would return
                    // that id.
                    foreach (ListViewItem litem in itemPanel1.Items)

                    {

                        if ((uint)litem.Tag == item.GetID())

                        {

                            litem.Selected = true;

                            itemPanel1.Select();

                            break;

                        }

                    }

                    break;

            }



            return new object[] { true };

        }



        /// <summary>
        /// Compares only the file name part of the path with each stored FileName, using
        /// case-sensitive Equals: "C:\a\Cat.png" does not match "cat.png". Returns the first match;
        /// entries without a FileName are skipped.
        /// </summary>
        private AttachmentItem IsDuplicateFileName(string filename)

        {

            foreach (KeyValuePair<uint, AttachmentItem> item in attItems)

            {

                string filenameFromFullPath = System.IO.Path.GetFileName(filename);

                if (item.Value.FileName != null && item.Value.FileName.Equals(filenameFromFullPath))

                {

                    return item.Value;

                }

            }

            return null;

        }



        /// <summary>
        /// Anything but a string is ignored. The file is read under impersonation; a read failure
        /// shows a message and restores the UI without adding.
        /// </summary>
        private void ThreadedAddFile(object ofile)

        {

            if (ofile != null && ofile is string)

            {

                string filename = (string)ofile;

                Log.LogMessage("exam.client.attach", LogLevel.debug, "threadedaddfile filename=" + filename);

                AttachmentItem addItem = new AttachmentItem();

                addItem.FileName = filename;

                addItem.AttachType = AttachmentTypeFromExtension(filename);

                Log.LogMessage("exam.client.attach", LogLevel.debug, "reading in file=" + filename);

                object o = ClientShell.imperosonateIfneeded();

                try

                {

                    addItem.readInFile(filename);

                }

                catch (Exception ex)
                {
                    Log.LogMessage("exam.client.attach", LogLevel.error, "attach dialog - Error reading in File={0} ex={1}", filename, ex.ToString());

                    MessageBoxEx.Show(ClientShell.getLanguagePhrase("Error reading in file") + ". " + ClientShell.getLanguagePhrase("If its a network location please copy the file to your desktop and try again"), ClientShell.getLanguagePhrase("Error reading in file"));
                    updateItemPanelWithNewItem(null);
                    return;

                }
                finally
                {

                    ClientShell.unimperosonateIfneeded(o);
                }

                Log.LogMessage("exam.client.attach", LogLevel.debug, "create Server for addFile");

                ClientShell client_Shell;

                // Without a ClientShell the item goes straight into the store. Otherwise a fresh
                // FileTransferServer is installed on the shell with progress, completion and
                // exception handlers before addFile, so upload events reach this dialog's bar;
                // after addFile returns the handlers and server are detached. The null check
                // covers CancelUploadThreaded having already stopped and cleared the server.
                if (((ClientExamMassStore)massStore).ClientShell == null)

                {

                    Log.LogMessage("exam.client.attach", LogLevel.debug, "ClientShell = null - must be offline.");

                    Log.LogMessage("exam.client.attach", LogLevel.debug, "updating in massstore");

                    massStore.getFileStore().addFile(addItem);

                }

                else

                {

                    client_Shell = ((ClientExamMassStore)massStore).ClientShell;

                    (client_Shell).fileSvrSetup = true;



                    ((ClientExamMassStore)massStore).ClientShell.m_FileSvr = new FileTransferServer.Server();



                    FileTransferServer.Server ss = ((ClientExamMassStore)massStore).ClientShell.m_FileSvr;

                    ss.TheProgressDelegate += new FileTransferServer.ProgressDelegate(ProgressUpdate);

                    FileTransferServer.Server sss = ((ClientExamMassStore)massStore).ClientShell.m_FileSvr;

                    sss.TheFileCompleteDelegate += new FileTransferServer.FileCompleteDelegate(FileComplete);





                    ((ClientExamMassStore)massStore).ClientShell.m_FileSvr.SetExceptionHandlerDelegate(fileTransferException);



                    Log.LogMessage("exam.client.attach", LogLevel.debug, "updating in massstore");

                    massStore.getFileStore().addFile(addItem);

                    Log.LogMessage("exam.client.attach", LogLevel.debug, "Finished updating in massstore");



                    client_Shell = ((ClientExamMassStore)massStore).ClientShell;

                    (client_Shell).fileSvrSetup = false;



                    if (((ClientExamMassStore)massStore).ClientShell.m_FileSvr != null)

                    {

                        FileTransferServer.Server ssRemove = ((ClientExamMassStore)massStore).ClientShell.m_FileSvr;

                        // Removing with a new delegate instance works because delegates compare
                        // equal when target and method match.
                        ssRemove.TheProgressDelegate -= new FileTransferServer.ProgressDelegate(ProgressUpdate);

                        FileTransferServer.Server sssRemove = ((ClientExamMassStore)massStore).ClientShell.m_FileSvr;

                        sssRemove.TheFileCompleteDelegate -= new FileTransferServer.FileCompleteDelegate(FileComplete);

                        ((ClientExamMassStore)massStore).ClientShell.m_FileSvr = null;

                    }



                }

                // A cancelled upload is not listed; CancelUpload has already restored the layout
                // in that case.
                if (!cancelled)

                {

                    Log.LogMessage("exam.client.attach", LogLevel.trace, "add thumb to panel and show panel");

                    updateItemPanelWithNewItem(addItem);

                }

            }

        }



        private delegate void delException(Exception ex);

        /// <summary>
        /// Posts itself to the progress bar's thread, then fills the bar and shows the error text
        /// in it.
        /// </summary>
        private void fileTransferException(Exception ex)

        {

            if (uploadProgress.InvokeRequired)

            {

                uploadProgress.BeginInvoke(new delException(fileTransferException), ex);

                return;

            }

            Log.LogMessage("exam.client.attach", LogLevel.error, "filetrtansfer Exception ex={0}", ex.ToString());

            uploadProgress.Value = 100;

            uploadProgress.Text = ClientShell.getLanguagePhrase("There was an Exception uploading the file");

        }



        private delegate void delstring(string filename);

        /// <summary>
        /// Posts itself to the progress bar's thread and fills the bar once the transfer reports
        /// the file done.
        /// </summary>
        private void FileComplete(string filename)

        {

            if (uploadProgress.InvokeRequired)

            {

                uploadProgress.BeginInvoke(new delstring(FileComplete), filename);

                return;

            }

            Log.LogMessage("exam.client.attach", LogLevel.debug, "Finished updating fileComplete filename={0}", filename);

            uploadProgress.Value = 100;

        }



        private delegate void dellonglong(long cur, long targ);

        private void ProgressUpdate(long current, long target)

        {

            if (uploadProgress.InvokeRequired)

            {

                uploadProgress.BeginInvoke(new dellonglong(ProgressUpdate), current, target);

                return;

            }

            // Percent of bytes sent, truncated by the cast: 512 of 2048 gives 25, 2 of 3 gives 66.
            double x = ((double)current / (double)target) * 100;

            Log.LogMessage("exam.client.attach", LogLevel.debug, "progress updating value={0}", x);

            uploadProgress.Value = (int)x;

        }



        /// <summary>
        /// Restores the idle layout: hides the bar, shrinks the client to the buttons plus 8 (392 +
        /// 8 = 400 with the designer layout) and re-enables the buttons. With an item it is
        /// registered in every cache and marked as requested, since its own thumbnail icon is
        /// already in the image list, then added and selected so Add returns it. Null only restores
        /// the layout.
        /// </summary>
        private void updateItemPanelWithNewItem(AttachmentItem it)

        {

            if (this._ctrlParent.InvokeRequired)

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

                itemPanel1.LargeImageList.Images.Add(it.GetID().ToString(), it.getThumbnailIcon());

                attItems.Add(it.GetID(), it);

                requestedImgs.Add(it.GetID());



                ListViewItem item = new ListViewItem(it.FileName, it.GetID().ToString());

                item.Tag = it.GetID();

                item.Selected = true;

                itemPanel1.Items.Add(item);

                itemPanel1.Select();

            }

        }



        private delegate void DELupdateItemPanelWithNewItem(AttachmentItem it);



        private void btnDelete_Click(object sender, EventArgs e)

        {

            deleteSelectedItem();

        }



        /// <summary>
        /// Acts on the first selected row only, scrolls it into view before the prompt, and removes
        /// it on a pool thread after Yes.
        /// </summary>
        private void deleteSelectedItem()

        {

            if (itemPanel1.SelectedItems.Count > 0)

            {

                ListViewItem item = itemPanel1.SelectedItems[0];

                item.EnsureVisible();

                uint fileID = (uint)item.Tag;

                AttachmentItem attItem = attItems[fileID];

                if (MessageBoxEx.Show(this, (attItem.FileName + "\n" + ClientShell.getLanguagePhrase("Are You Sure?")), ClientShell.getLanguagePhrase("Delete Attachment "), MessageBoxButtons.YesNo) == DialogResult.Yes)

                {

                    ThreadPool.QueueUserWorkItem(ThreadedRemoveFile, fileID);

                }

            }

        }



        /// <summary>
        /// The store's result decides the outcome: success removes the row on the UI thread,
        /// failure tells the user the file is used by questions. The cast needs a
        /// ClientExamMassStore.
        /// </summary>
        private void ThreadedRemoveFile(object obj)

        {

            if (obj != null && obj is uint)

            {

                bool sucess = ((ClientExamMassStore)massStore).removeFile((uint)obj);

                if (sucess)

                {

                    removeItemFromItemsPanel(obj);

                }

                else

                {

                    tellUserCannotDeleteFile(new object());

                }

            }

        }



        /// <summary>

        /// must be run from the UI thread. becuase it modifyies the UI.

        /// </summary>

        /// <param name="obj"></param>

        private void removeItemFromItemsPanel(object obj)

        {

            // Clears the id from every cache and the image list, removes its row, then checks for
            // thumbnails because other rows may have moved into view.
            if (this._ctrlParent.InvokeRequired)

            {

                _ctrlParent.BeginInvoke(new Action<object>(removeItemFromItemsPanel), obj);

                return;

            }

            if (obj != null && obj is uint)

            {

                uint fileID = (uint)obj;

                DctImages.Remove(fileID);

                itemPanel1.LargeImageList.Images.RemoveByKey(fileID.ToString());

                attItems.Remove(fileID);

                requestedImgs.Remove(fileID);

                foreach (ListViewItem item in itemPanel1.Items)

                {

                    if ((uint)item.Tag == fileID)

                    {

                        itemPanel1.Items.Remove(item);

                    }

                }

                CheckAndUpdateThumbs();

            }

        }



        private void tellUserCannotDeleteFile(object obj)

        {

            if (this._ctrlParent.InvokeRequired)

            {

                // The argument is not used, so a new object is passed on the post.
                _ctrlParent.BeginInvoke(new Action<object>(tellUserCannotDeleteFile), new object());

                return;

            }



            MessageBoxEx.Show(this, ClientShell.getLanguagePhrase("is currently in use in a Question(s)"),

                ClientShell.getLanguagePhrase("Cannot Delete File"), MessageBoxButtons.OK);

        }



        private void itemPanel1_SelectedIndexChanged(object sender, EventArgs e)

        {

            selectItem();

        }



        /// <summary>
        /// For images shows the size with localised words, for example "Width 800 Height 600"; for
        /// other types clears the label. Failures are only logged at trace level.
        /// </summary>
        private void selectItem()

        {

            if (itemPanel1.SelectedItems.Count > 0)

            {

                ListViewItem item = itemPanel1.SelectedItems[0];

                AttachmentItem attitem = attItems[(uint)item.Tag];



                if (attitem.AttachType != AttachmentType.IMAGE)

                {

                    try

                    {

                        lblImageInfo.Text = "";

                    }

                    catch (Exception ex)

                    {

                        Log.LogMessage("exam.client.editattachselectdialog", LogLevel.trace, "exception in itemPanel1_SelectedIndexChanged attach !image error={0}", ex);

                    }

                }

                else

                {

                    try

                    {

                        lblImageInfo.Text = String.Format("{0} {1} {2} {3}", ClientShell.getLanguagePhrase("Width"), attitem.size.Width, ClientShell.getLanguagePhrase("Height"), attitem.size.Height);

                    }

                    catch (Exception ex)

                    {

                        Log.LogMessage("exam.client.editattachselectdialog", LogLevel.trace, "exception in itemPanel1_SelectedIndexChanged attach is image error={0}", ex);

                    }

                }



            }

        }



        /// <summary>
        /// Lower-cases the extension and drops its dot before matching: "Photo.JPG" gives "jpg" and
        /// IMAGE, "notes.txt" gives FILE, and a name without an extension gives FILE.
        /// </summary>
        private static AttachmentType AttachmentTypeFromExtension(string filename)

        {

            string ext = System.IO.Path.GetExtension(filename).ToLowerInvariant();

            // GetExtension returns an empty string when there is no extension, so this guard keeps
            // Substring(1) from running on it.
            if (!string.IsNullOrEmpty(ext))

            {

                switch (ext.Substring(1))

                {

                    case "jpg":

                    case "gif":

                    case "png":

                    case "bmp":

                    case "tga":

                    case "tif":

                    case "jpeg":

                    case "tiff":

                        return AttachmentType.IMAGE;

                    default:

                        return AttachmentType.FILE;

                }

            }

            return AttachmentType.FILE;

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
        /// Skipped while the list is hidden; queues a request only when some visible rows still
        /// lack thumbnails.
        /// </summary>
        private void CheckAndUpdateThumbs()
        {

            if (itemPanel1.Visible)
            {
                List<uint> requestlist = GetIndexes(itemPanel1);
                if (requestlist.Count > 0)
                {
                    ThreadPool.QueueUserWorkItem(RequestThumbnails, requestlist);
                }

            }
        }



        /// <summary>
        /// Walks every row by index and keeps ids that are not yet requested, whose row rectangle
        /// overlaps the client area and that are in DctImages. The ids are not marked here;
        /// RequestThumbnails marks them under its lock, so overlapping scroll events may queue the
        /// same id yet it is fetched once.
        /// </summary>
        private List<uint> GetIndexes(ListView vv)
        {

            List<uint> indexlist = new List<uint>();

            for (int i = 0; i < vv.Items.Count; ++i)

            {

                uint uork = (uint)vv.Items[i].Tag;

                if (!requestedImgs.Contains(uork))

                {

                    if (vv.GetItemRect(i).IntersectsWith(vv.ClientRectangle))

                    {

                        if (DctImages.Contains(uork))

                        {

                            indexlist.Add(uork);

                        }

                    }

                }

            }

            return indexlist;

        }



        /// <summary>
        /// Escape cancels, Enter acts like Add and Delete deletes the selected attachment.
        /// </summary>
        private void itemPanel1_PreviewKeyDown(object sender, PreviewKeyDownEventArgs e)

        {

            switch (e.KeyCode)

            {

                case Keys.Escape:

                    DialogResult = DialogResult.Cancel;

                    break;

                case Keys.Enter:

                    TriggerAdd();

                    break;

                case Keys.Delete:

                    deleteSelectedItem();

                    break;

            }

        }



        /// <summary>
        /// Activating a row, by double-click or Enter, acts like Add.
        /// </summary>
        private void itemPanel1_ItemActivate(object sender, EventArgs e)

        {

            TriggerAdd();

        }



        private void itemPanel1_SizeChanged(object sender, EventArgs e)

        {

            CheckAndUpdateThumbs();

        }



        /// <summary>
        /// Asks only while the bar is visible, meaning an upload is running, and only when the user
        /// closes the form. Yes cancels the upload in the background and lets the form close; No
        /// cancels the close. Other close reasons pass through.
        /// </summary>
        private void EditAttachSelectDialog_FormClosing(object sender, FormClosingEventArgs e)

        {

            if (uploadProgress.Visible && e.CloseReason == CloseReason.UserClosing)

            {

                string InProgress = ClientShell.getLanguagePhrase("In Progress");

                if (MessageBoxEx.Show(this, InProgress + " " + ClientShell.getLanguagePhrase("Would you like to Cancel the Upload?"), InProgress, MessageBoxButtons.YesNo) == DialogResult.Yes)

                {

                    ThreadPool.QueueUserWorkItem(CancelUploadThreaded);

                }

                else

                {

                    e.Cancel = true;

                }

            }

        }



        #region Cleanup code

        /// <summary>

        /// Clean up any resources being used.

        /// </summary>

        protected override void Dispose(bool disposing)

        {

            // Disposes the designer container when managed resources are being released, then lets
            // the base form clean up.
            if (disposing && components != null)

            {

                components.Dispose();

            }

            base.Dispose(disposing);

        }

        #region Windows Forms Designer generated code

        /// <summary>

        /// Required method for Designer support - do not modify

        /// the contents of this method with the code editor.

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

            this.btnAdd.Anchor = (System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right));

            this.btnAdd.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground;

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

            this.btnCancel.Anchor = (System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right));

            this.btnCancel.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground;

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

            this.btnImport.Anchor = (System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left));

            this.btnImport.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground;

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

            this.btnDelete.Anchor = (System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left));

            this.btnDelete.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground;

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

            this.itemPanel1.Anchor = (System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)

            | System.Windows.Forms.AnchorStyles.Left)

            | System.Windows.Forms.AnchorStyles.Right));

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

            this.uploadProgress.Anchor = (System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)

            | System.Windows.Forms.AnchorStyles.Right));

            // 

            // 

            // 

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

            this.lblImageInfo.Anchor = (System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)

            | System.Windows.Forms.AnchorStyles.Right));

            // 

            // 

            // 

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

        private System.ComponentModel.IContainer components = null;

        private ClientExam.UserControls.MyListView itemPanel1;

        private DevComponents.DotNetBar.ButtonX btnAdd;

        private DevComponents.DotNetBar.ButtonX btnCancel;

        private DevComponents.DotNetBar.ButtonX btnImport;

        private DevComponents.DotNetBar.ButtonX btnDelete;

        private DevComponents.DotNetBar.Controls.ProgressBarX uploadProgress;

        private DevComponents.DotNetBar.LabelX lblImageInfo;

    }

}



#endregion
