/*
 * Keeps attachment files keyed by uint ID in a ClientStore cache and works in one of two modes.
 * With a ClientShell, adds, removals, updates and key lists go to the shell, and missing file
 * contents are pulled from the server on first use and cached. Without a shell in standalone mode,
 * the cache is loaded once from the binary file at StorePath and rewritten after each add or
 * update. That file holds a count, a reserved byte, every header and then every body in the same
 * order, and PopulateFromBinFile reads it back in that order. SaveNow keeps a backup and proves
 * each save by reloading it into a scratch store.
 */
namespace clientstores
{
    using examdata.client.examProperties;
    using System;
    using System.IO;
    using System.Text;
    using System.Xml;
    using System.Collections.Generic;
    using examdata;
using utils;
using System.Drawing;
    using examlib.UserControls;

    public class ClientFileStore : stores.IFileStore
    {
        public const string XML_ClassTag = "FILESTORE";
        public const string XML_FileTag = "File";
        public const string XML_FileIDTag = "FileID";
        /// <summary>
        /// Serialises getFileByID so two callers cannot fetch the same missing file from the server
        /// at once; no other method here takes this lock.
        /// </summary>
        object oLockMe = new object();

        /// <summary>
        /// Cache of attachments by ID; in shell mode it can hold null placeholders added through
        /// GetKeys, which getFileByID treats as not yet downloaded.
        /// </summary>
        ClientStore<AttachmentItem> files;
        /// <summary>
        /// Null selects local mode, where nothing goes to a server and, if _StandAlone is set, the
        /// cache is backed by the file at StorePath.
        /// </summary>
        private ClientExam.ClientShell _clientshell;
        private bool _StandAlone;
        private string _storePath = StaticValues.StandAloneMassStoreDir + StaticValues.FileStoreName +
           utils.ExamConstVariables.taltetraExamFileStoreExt;
        internal string StorePath
        {
            get { return _storePath; }
            set
            {
                // The value is treated as a directory prefix; the store name and extension are
                // appended by plain concatenation, so it must end with a path separator.
                _storePath = value + StaticValues.FileStoreName +
                   ExamConstVariables.taltetraExamFileStoreExt;
            }
        }

        /// <summary>
        /// The cache starts empty; nothing is read from disk until a method calls LoadStandAlone.
        /// </summary>
        internal ClientFileStore(ClientExam.ClientShell clientShell, bool StandAlone)
        {
            _clientshell = clientShell;
            _StandAlone = StandAlone;
            files = new ClientStore<AttachmentItem> ();
        }

        public AttachmentItem addFile(AttachmentItem item)
        {
            Log.LogMessage("exam.client.filestore", LogLevel.l_eventTrace, "ClientFileStore.addFile");
            // add a file to the class store, and return the new item

            if (_clientshell == null)
            {
                // Loading the saved store first keeps the new key clear of items already on disk.
                LoadStandAlone();
                uint[] keys = files.GetKeys();
                // The new key is one past the last key returned: keys 0, 1, 2 give 3, and an empty
                // store gives 0. This relies on the last key in the array being the largest.
                uint nextkey = (uint)((keys.Length > 0) ? (int)keys[keys.Length - 1] + 1 : 0);
                item.SetID(nextkey);
                files.updateItem(nextkey, item);
                // This writes only when _StandAlone is set; otherwise the new item lives only in
                // memory.
                this.SaveAllResources(_storePath); // to save the new item if quitting
                return item;
            }
            else
                return _clientshell.AddFile(item);
        }

        public void CancelAddFile()
        {
            Log.LogMessage("exam.client.filestore", LogLevel.l_eventTrace, "ClientFileStore.canceladdfile");
            // Only shell mode has a pending add to cancel; in local mode this does nothing.
            if (_clientshell != null)
            {
                _clientshell.CancelAddFile();
            }
        }

        /// <summary>
        /// remove a file item
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public bool removeFile(uint id)
        {
            // uint.MaxValue is the no-file ID throughout this class. Without a shell this always
            // returns false and leaves the cache unchanged.
            if ((id != uint.MaxValue) && (_clientshell != null))
            {
                bool bRet = false;
                string strResult = _clientshell.removeFileById(id);
                // The shell replies with text, and only a reply that parses as true, in any letter
                // case, drops the cached copy.
                if (bool.TryParse(strResult, out bRet) && bRet)
                {
                    files.removeItem(id);
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// update the requested file
        /// </summary>
        /// <param name="iID"></param>
        /// <param name="attachmentItem"></param>
        public void updateFile(uint iID, AttachmentItem attachmentItem)
        {
            Log.LogMessage("exam.client.filestore", LogLevel.l_eventTrace,
               "ClientFileStore.updateFile id={0} raw={1}", iID,
               attachmentItem.rawFile == null ? null : attachmentItem.rawFile.Length.ToString());
            if (iID != uint.MaxValue)
            {
                // The saved store is loaded before the write so a later save still contains the
                // existing items; the update then goes to the shell or straight to disk.
                LoadStandAlone();
                files.updateItem(iID, attachmentItem);
                if (_clientshell != null)
                {
                    _clientshell.updateFile(iID, attachmentItem);
                }
                else
                {
                    this.SaveAllResources(this.StorePath);
                }
            }
        }

        /// <summary>
        /// get the file with the specific id
        /// </summary>
        /// <param name="iID"></param>
        /// <returns></returns>
        public AttachmentItem getFileByID(uint iID)
        {
            Log.LogMessage("exam.client.filestore", LogLevel.l_eventTrace, "get lock getFileById({0}) stack={1}",
                                iID, System.Environment.StackTrace);
            lock (oLockMe)
            {
                Log.LogMessage("exam.client.filestore", LogLevel.l_eventTrace, "GOT lock getFileById({0})", iID);
                if (iID != uint.MaxValue)
                {
                    // In local mode the cache is the only source, so the saved store must be
                    // loaded before the lookup.
                    if (_clientshell == null)
                    {
                        LoadStandAlone();
                    }
                    // Null here covers both unknown IDs and ensureKeys placeholders; in shell mode
                    // either case triggers a server fetch.
                    AttachmentItem ai = this.files.getByID(iID);
                    Log.LogMessage("exam.client.filestore", LogLevel.l_eventTrace, "getFile({0})={1}", iID, ai == null ? null : ai.FileName);
                    if ((ai == null) && (_clientshell != null))
                    {
                        Log.LogMessage("exam.client.filestore", LogLevel.l_startupLogic, "getFileFromServer({0})", iID);
                        string serverResult = _clientshell.getFileById(iID);

                        if (String.IsNullOrEmpty(serverResult))
                        {
                            Log.LogMessage("exam.client.filestore", LogLevel.l_startupLogic, "getFileFromServer({0}) responce={1}", iID, null);
                        }
                        else
                        {
                            // Only the reply's first 20 characters and 19 characters near its end
                            // are logged, which keeps log lines short.
                            Log.LogMessage("exam.client.filestore", LogLevel.l_startupLogic, "getFileFromServer({0}) responce={1}{2}", iID,
                                serverResult.Substring(0, 20), serverResult.Substring(serverResult.Length - 20, 19));

                            // The reply fields are separated by '^'. The third field is the item's
                            // XML, the second is parsed as an int, and the first is split on
                            // commas; both go to FilePull with the local receive path.
                            string[] splits = serverResult.Split(new char[] { '^' });
                            XmlTextReader rdr = new XmlTextReader(new StringReader(splits[2]));
                            ai = new AttachmentItem();
                            ai.PopulateFromXmlSerializer(rdr);
                            // The item is cached before the pull, so the entry exists while its
                            // body is being transferred.
                            this.files.updateItem(iID, ai);
                            string recvFileName = StaticValues.FileRecvPath + Path.GetFileName(ai.TempFileName);
                            _clientshell.FilePull(int.Parse(splits[1]), splits[0].Split(','), recvFileName);
                            try
                            {
                                ai.rawFile = Helper.FileReadAllBytesSafe(recvFileName);
                                // The content now lives in rawFile, so the temporary file name is
                                // cleared.
                                ai.TempFileName = null;
                            }
                            catch (Exception ex)
                            {
                                Log.LogMessage("exam.client.clientfilestore", LogLevel.l_error, "Exception reading file ex={0}", ex.ToString());
                                // Removing the half-filled entry makes the next call ask the
                                // server again instead of returning an item without content.
                                this.files.removeItem(iID);
                                return null;
                            }
                            this.files.updateItem(iID, ai);
                        }
                    }
                    Log.LogMessage("exam.client.filestore", LogLevel.l_eventTrace, "RELEASE lock item getFileById({0})", iID);
                    return ai;
                }
                Log.LogMessage("exam.client.filestore", LogLevel.l_eventTrace, "RELEASE lock null getFileById({0})", iID);
                return null;
            }
        }

        public static object lockObj = new object();

        /// <summary>
        /// save in standalone case.
        /// </summary>
        public void SaveAllResources(string filestoreName)
        {
            if (_StandAlone)
            {
                LoadStandAlone();
                SaveNow(filestoreName);
            }
        }

        /// <summary>
        /// Saves with a safety net: it copies the current file aside, writes the new one, then
        /// proves it by reloading, and puts the copy back if that reload throws.
        /// </summary>
        internal void SaveNow(string filestoreName)
        {
            bool bOldFileExisted = false;
            if (File.Exists(filestoreName))
            {
                bOldFileExisted = true;
            }

            string backupFileName = null;
            if (bOldFileExisted)
            {
                // The backup name inserts Copy before the last dot, so store.dat becomes
                // storeCopy.dat; an existing backup is overwritten.
                backupFileName = filestoreName.Substring(0, filestoreName.LastIndexOf(".")) + "Copy" + filestoreName.Substring(filestoreName.LastIndexOf("."));
                Log.LogMessage("exam.client.filestore", LogLevel.l_warning, "Save Resources- backup old saves file={0}", backupFileName);
                System.IO.File.Copy(filestoreName, backupFileName, true);
            }
            try
            {
                createBinaryFileFromAttachments(new List<uint>(this.GetKeys()), filestoreName);
                Log.LogMessage("exam.client.filestore", LogLevel.l_warning, "save as standalone={0}", filestoreName);
                // The file is reloaded into a separate store with no shell that is not standalone,
                // so reading it leaves this cache untouched; any exception counts as a bad save.
                ClientFileStore fsTest = new ClientFileStore(null, false);
                fsTest.populateFromBinFileWithExceptions(filestoreName);
                Log.LogMessage("exam.client.filestore", LogLevel.l_warning, "standalone filestore reloaded and is valid={0}", filestoreName);
            }
            catch (Exception ex)
            {
                // The restore runs only for exceptions that reach this block.
                // createBinaryFileFromAttachments logs its own write errors and does not rethrow
                // them, so those errors only lead here if the reload then fails.
                Log.LogMessage("exam.client.filestore", LogLevel.l_warning, "Exception saving filestore ex={0}", ex.ToString());
                // try to restore the file if exists
                if (bOldFileExisted)
                {
                    try
                    {
                        System.IO.File.Copy(backupFileName, filestoreName, true);
                        Log.LogMessage("exam.client.filestore", LogLevel.l_warning, "backup filestore has been restored");
                        // only delete the backup file if successful
                        System.IO.File.Delete(backupFileName);
                    }
                    catch (Exception ex2)
                    {
                        Log.LogMessage("exam.client.filestore", LogLevel.l_warning, "exception restoring backup files ex={0}", ex2.ToString());
                    }
                }
            }
        }

        /// <summary>
        /// Reads from disk only in standalone mode and only while the cache is empty, so after the
        /// first load, or after the first item is added, later calls do nothing.
        /// </summary>
        private void LoadStandAlone()
        {
            if (_StandAlone && _storePath != null)
            {
                if (files == null || files.GetKeys().Length == 0)
                {
                    if (files == null)
                    {
                        files = new ClientStore<AttachmentItem>();
                    }
                    this.PopulateFromBinFile(_storePath);
                }
            }
        }

        /// <summary>
        /// In shell mode the server's key list is first merged in as placeholders, so the result
        /// also includes files not yet downloaded.
        /// </summary>
        public uint[] GetKeys()
        {
            if (_clientshell != null)
            {
                this.files.ensureKeys(_clientshell.getFileKeys());
            }
            return this.files.GetKeys();
        }

        /// <summary>
        /// In local mode the summaries come from cached items whose AttachType equals iType; null
        /// entries are skipped.
        /// </summary>
        public Dictionary<uint, string> GetSummaryXMLOfType(int iType)
        {
            if (_clientshell != null)
            {
                return _clientshell.GetSummaryXMLOfType((AttachmentType)iType);
            }
            else
            {
                Dictionary<uint, string> tmp = new Dictionary<uint, string>();
                foreach (uint iID in this.files.GetKeys())
                {
                    AttachmentItem ai = this.files.getByID(iID);
                    if ((ai != null) && ((int)ai.AttachType == iType))
                    {
                        tmp.Add(iID, examdata.client.examProperties.answers.AnswerUtils.generateSummaryXML(ai));
                    }
                }
                return tmp;
            }
        }

        public void createBinaryFileFromAttachments(List<uint> ids, string szFileName)
        {
            try
            {
                if (String.IsNullOrEmpty(szFileName))
                {
                    // With no name given, the default is resolved against the process's current
                    // directory.
                    szFileName = "exam.dat";
                }
                using (System.IO.FileStream f = new System.IO.FileStream(szFileName, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.Write))
                {
                    using (System.IO.BinaryWriter w = new System.IO.BinaryWriter(f))
                    {
                        var enc = new System.Text.UnicodeEncoding();
                        // The count is written as a 4-byte int in the machine's byte order and
                        // followed by one reserved zero byte, which the reader skips.
                        byte[] buf = BitConverter.GetBytes(ids.Count);
                        w.Write(buf);
                        w.Write((Byte)(0));   // addes a byte for future compatibility possibilities
                        // All headers are written first and all bodies after them, both in ids
                        // order, and the reader depends on this layout. Two files give: count,
                        // byte, header A, header B, body A, body B.
                        foreach (uint id in ids)
                        {
                            Log.LogMessage("exam.client.filestore", LogLevel.l_scriptVerboseTrace,
                                "write out file header client id={0}", id);
                            // In shell mode getFileByID may download the item from the server
                            // before its header can be written.
                            AttachmentItem item = this.getFileByID(id);
                            w.Write(item.getHeaderAsByteArray());
                        }
                        w.Flush();
                        foreach (uint id in ids)
                        {
                            Log.LogMessage("exam.client.filestore", LogLevel.l_scriptVerboseTrace,
                                "write out file bytearray client id={0}", id);
                            AttachmentItem item = this.getFileByID(id);
                            w.Write(item.getRawFileAsByteArray());
                        }
                        w.Flush();
                        w.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are logged with the ID list and not rethrown, so callers get no failure
                // signal from this method.
                string ids2 = SerializeHelper.getDelimitedStringFromuintList(ids);
                Log.LogMessage("exam.client.clientfilestore", LogLevel.l_error, "exception in createbinaryfilefromattachments ids={1} error={0}", ex, ids2);
            }
        }

        public void PopulateFromBinFile(string szFileName)
        {
            if (String.IsNullOrEmpty(szFileName))
            {
                szFileName = "exam.dat";
            }
            string FilenameToCheck = string.Empty;
            // relative names are taken from the send/recv directory.
            if (Path.IsPathRooted(szFileName))
            {
                FilenameToCheck = szFileName;
            }
            else
            {
                // A relative name keeps only its file-name part and is looked up in FileRecvPath,
                // so sub\a.dat resolves to FileRecvPath plus a.dat.
                FilenameToCheck = examdata.StaticValues.FileRecvPath + Path.GetFileName(szFileName);
            }
            if (File.Exists(FilenameToCheck))
            {
                // The impersonation token is released in finally, whether the read succeeds or
                // fails.
                object tok = ClientExam.ClientShell.imperosonateIfneeded();
                try
                {
                    this.populateFromBinFileWithExceptions(FilenameToCheck);
                    return;
                }
                catch (Exception ex)
                {
                    // The error is logged and swallowed, and items read before the failure stay in
                    // the cache.
                    Log.LogMessage("exam.client.clientfilestore", LogLevel.l_error, "Exception reading file to populate from ex={0}", ex.ToString());
                }
                finally
                {
                    ClientExam.ClientShell.unimperosonateIfneeded(tok);
                }
            }
        }

        /// <summary>
        /// Throws on any read error, which SaveNow relies on to validate a fresh save.
        /// </summary>
        public void populateFromBinFileWithExceptions(string FilenameToCheck)
        {
            List<uint> idlist = new List<uint>();
            using (System.IO.FileStream filestore = new System.IO.FileStream(FilenameToCheck,
                System.IO.FileMode.Open, System.IO.FileAccess.Read))
            {
                using (System.IO.BinaryReader ss = new System.IO.BinaryReader(filestore))
                {
                    byte[] buf = ss.ReadBytes(4);
                    ss.ReadByte();
                    int cnt = BitConverter.ToInt32(buf, 0);
                    var enc = new System.Text.UnicodeEncoding();
                    for (int i = 0; i < cnt; i++)
                    {
                        // Each header carries its own ID, which becomes its cache key; an existing
                        // item with that ID is replaced.
                        AttachmentItem ai = AttachmentItem.CreateFromHeaderByteArray(ss);
                        idlist.Add(ai.GetID());
                        this.files.updateItem(ai.GetID(), ai);
                    }
                    this.files.GetKeys();
                    // Bodies follow in header order, so the j-th body belongs to the j-th ID read.
                    for (int j = 0; j < cnt; j++)
                    {
                        AttachmentItem ai = files.getByID(idlist[j]);
                        ai.ReadRawFileFromByteArray(ss);
                    }
                    ss.Close();
                }
            }
        }

        
        // list of System.Drawing.Image in order of IDs passed in.
        public List<Image> GetThumbnails(uint[] IDS)
        {
            // Shell mode delegates to the server. Local mode decodes items of type ANY as images
            // scaled to 80 by 60 and uses the file icon for other types.
            if (_clientshell != null)
            {
                return _clientshell.GetThumbnails(new List<uint>(IDS));
            }
            else
            {
                List<Image> listRet = new List<Image>();
                foreach (uint i in IDS)
                {
                    AttachmentItem a = this.getFileByID(i);
                    if (a.AttachType == AttachmentType.ANY)
                    {
                        // Items with no raw data, or without an icon, add nothing, so the result
                        // can be shorter than IDS and later positions shift.
                        if (a.rawFile != null)
                        {
                            listRet.Add(Image.FromStream
                                (new MemoryStream(a.rawFile)).GetThumbnailImage(80, 60, null, IntPtr.Zero));
                        }
                        else
                        {
                            Log.LogMessage("exam.client.filestore", LogLevel.l_startupLogic, "GetThumbnails - rawfile {0} is null", a.GetID());
                        }

                    }
                    else
                    {
                        Icon ic = a.getFileIcon();
                        if (ic != null)
                        {
                            listRet.Add(ic.ToBitmap());
                        }
                    }
                }
                return listRet;
            }
        }
    }
}
