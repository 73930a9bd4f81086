/*
 * Keeps exam attachments in memory in a ServerStore keyed by uint ID, writes them to disk as one
 * file per attachment, and can export or import a chosen set as a single binary file. Changes
 * (addFile, updateFile, removeFile) take lockObj, edit the map and call flagNeedsSaving.
 * flagNeedsSaving delays the disk write with a one-shot 30-second timer that restarts on each
 * change. The timer handler and ForceSerializeIfNeeded both end in SaveResourcesNow under the same
 * lock. InitialRead rebuilds the map from the store directory and raises NextID past every loaded
 * ID. uint.MaxValue stands for "no attachment" throughout.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using stores;
using utils;
using System.IO;
using System.Timers;

namespace serverstores
{
    /// <summary>
    /// Attachment store for the server, guarded by one lock object that every public reader and
    /// writer takes before touching fileStore.
    /// </summary>
    public class ServerFileStore : IFileStore
    {
        /// <summary>
        /// Public lock shared by all map access and by saving; Monitor locks are re-entrant, so
        /// methods holding it can call getFileByID or GetKeys, which lock it again.
        /// </summary>
        public object lockObj = new object();
        public const string XML_ClassTag = "FILESTORE";
        public const string XML_FileTag = "File";
        public const string XML_FileIDTag = "FileID";

        private Timer saveTimer = new Timer();
        /// <summary>
        /// Time of the first change in the current run of restarted timers; flagNeedsSaving uses it
        /// to force a save once changes have kept postponing the timer for over 30 minutes.
        /// </summary>
        private DateTime saveFirstRequest;

        private ServerStore<AttachmentItem> fileStore;
        /// <summary>
        /// When true, flagNeedsSaving returns at once, so changes made while this flag is set
        /// schedule no save.
        /// </summary>
        private bool loadingStore;
        /// <summary>
        /// Re-entry guard for SaveResourcesNow, so a save reached again while one is running
        /// returns at once.
        /// </summary>
        private bool curentlySaving;

        /// <summary>
        /// constructor for filestore
        /// </summary>
        internal ServerFileStore()
        {
            fileStore = new ServerStore<AttachmentItem>();
        }

        public AttachmentItem addFile(AttachmentItem item)
        {
            lock (lockObj)
            {
                // The item gets the current NextID before addItem runs; incrementNextID returns
                // that same value, so the item's own ID matches its map key. Example: NextID 5
                // gives SetID(5), key 5, and NextID becomes 6.
                item.SetID(fileStore.NextID);
                fileStore.addItem(item);
                flagNeedsSaving();
            }

            Log.LogMessage("exam.server.filestore", LogLevel.DEBUG_LEVEL_2, "file Added {0}", item.GetID());
            return item;
        }

        public bool removeFile(uint id)
        {
            // uint.MaxValue means no attachment, so it is rejected with false. Any other ID
            // returns true, even when the key is absent, because removeItem then does nothing.
            if (id != uint.MaxValue)
            {
                lock (lockObj)
                {
                    fileStore.removeItem(id);
                    flagNeedsSaving();
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Builds a new AttachmentItem from a received file and its metadata strings without
        /// putting it into fileStore. attachmenttype must be an AttachmentType member name, and
        /// attachmentSize is "width,height", so "640,480" becomes Size(640, 480). A missing file,
        /// or any parse or read failure, is logged and returns null.
        /// </summary>
        public AttachmentItem UpdateFileFromDat(uint curInd, string receivePath, string attachmentName, string attachmenttype, string attachmentSize)
        {
            if (File.Exists(receivePath))
            {
                lock (lockObj)
                {
                    try
                    {
                        AttachmentItem attachment = new AttachmentItem(curInd);
                        attachment.FileName = attachmentName;
                        attachment.AttachType = (AttachmentType)Enum.Parse(typeof(AttachmentType), attachmenttype);
                        var size = attachmentSize.Split(',');
                        attachment.size = new Size(int.Parse(size[0]), int.Parse(size[1]));
                        Log.LogMessage("exam.server.service", LogLevel.VERBOSE, "server read from dat=" + receivePath);
                        attachment.rawFile = Helper.FileReadAllBytesSafe(receivePath);
                        return attachment;
                    }
                    catch (Exception ex)
                    {
                        Log.LogMessage("exam.server.servicectrl", LogLevel.ERROR, "Exception reading file to update from ex={0}", ex.ToString());
                    }
                }
            }
            return null;
        }

        public void updateFile(uint index, AttachmentItem attachmentItem)
        {
            // The log shows the raw byte count, or null when rawFile is null.
            Log.LogMessage("exam.server.filestore", LogLevel.DEBUG,
                "ServerFileStore.updateFile id={0} raw={1}",
                index,
                attachmentItem.rawFile != null ? attachmentItem.rawFile.Length.ToString() : null
                );
            // uint.MaxValue is ignored without error. Any other index must already have been
            // issued, so it must be below NextID.
            if (index != uint.MaxValue)
            {
                // This check runs before the lock is taken. Example: with NextID 6, index 6
                // throws, while index 5 passes even if item 5 was removed.
                if (index >= fileStore.NextID)
                {
                    throw new IndexOutOfRangeException(string.Format("server updateFile curind={0} should be below {1}", index, fileStore.NextID));
                }

                lock (lockObj)
                {
                    Log.LogMessage("exam.server.filestore", LogLevel.VERBOSE, "update item id=" + index + " =" + attachmentItem);
                    // updateItem removes any old entry and adds the new one, so a valid index that
                    // is no longer in the map is added back.
                    fileStore.updateItem(index, attachmentItem);
                    flagNeedsSaving();
                }
            }

        }

        /// <summary>
        /// Returns one thumbnail per requested ID, in the order given, all under a single hold of
        /// the lock.
        /// </summary>
        public List<System.Drawing.Image> GetThumbnails(uint[] IDS)
        {
            List<System.Drawing.Image> list = new List<Image>();
            lock (lockObj)
            {
                foreach (uint id in IDS)
                {
                    AttachmentItem ai = getFileByID(id);
                    list.Add(ai.getThumbnailIcon());
                }
            }
            return list;
        }

        /// <summary>
        /// Returns null for uint.MaxValue and throws for IDs at or above NextID. IDs below NextID
        /// that are not in the map come back as null, because getByID returns default(T).
        /// </summary>
        public AttachmentItem getFileByID(uint iID)
        {
            lock (lockObj)
            {
                if (iID == uint.MaxValue)
                {
                    Log.LogMessage("Exam.server.filestore", LogLevel.WARN, "getfilebyid({0}) null", iID);
                    return null;
                }
                Log.LogMessage("Exam.server.filestore", LogLevel.WARN, "getfilebyid({0}) nextid={1}", iID, fileStore.NextID);
                if (iID >= fileStore.NextID)
                {
                    throw new IndexOutOfRangeException(string.Format("server getFileByID curind={0} should be below {1}", iID, fileStore.NextID));
                }

                AttachmentItem itemToReturn = (AttachmentItem)fileStore.getByID(iID);
                Log.LogMessage("Exam.server.filestore", LogLevel.WARN, "getfilebyid({0}) return={1}", iID, itemToReturn == null ? null : itemToReturn.FileName);
                return itemToReturn;
            }
        }

        #region Inner Web Server Save Methods

        /// <summary>
        /// method to fire off a seialization after a set time (so that not continously serializing as users work)
        /// </summary>
        public void flagNeedsSaving()
        {
            if (loadingStore)
            {
                return;
            }

            if (!saveTimer.Enabled)
            {
                Log.LogMessage("exam.server.filestore", LogLevel.DEBUG, "file saveTimer init");
                saveFirstRequest = DateTime.Now;
                saveTimer.AutoReset = false;
                saveTimer.Elapsed += SaveResources;
            }

            saveTimer.Stop();

            saveTimer.Interval = 30 * 1000;
            
            saveTimer.Start();
            Log.LogMessage("exam.server.filestore", LogLevel.DEBUG, "file saveTimer started {0}", DateTime.Now);

            // If changes keep arriving less than 30 seconds apart, the timer never fires. So once
            // the first pending change is over 30 minutes old, the save happens right away.
            if (DateTime.Now.Subtract(saveFirstRequest).TotalMinutes > 30)
            {
                ForceSerializeIfNeeded();
            }
        }

        /// <summary>
        /// Runs on a timer thread when the countdown expires, saves under the lock, then
        /// unsubscribes so the next countdown can subscribe again.
        /// </summary>
        private void SaveResources(Object sender, ElapsedEventArgs e)
        {
            Log.LogMessage("exam.server.filestore", LogLevel.DEBUG, "savetime elapsed - FileStore");
            lockStoreAndSaveNow();
            saveTimer.Elapsed -= SaveResources;
        }

        /// <summary>
        /// method to take current values and seriliaze to file
        /// uses the store's lock object so all change towards store are locked whilst serialization
        /// uses a backup of files in case of error writing out ie. users current file is overwrittent and corrupt
        /// </summary>
        public void ForceSerializeIfNeeded()
        {
            if (saveTimer != null && saveTimer.Enabled)
            {
                saveTimer.Stop();
                Log.LogMessage("exam.server.filestore", LogLevel.DEBUG,
                     "savetime forced save FileStore");
                lockStoreAndSaveNow();
            }
        }

        /// <summary>
        /// Entry point for saving: takes lockObj so no change can occur while the directory is
        /// rewritten.
        /// </summary>
        public void lockStoreAndSaveNow()
        {
            lock (lockObj)
            {
                Log.LogMessage("exam.server.filestore", LogLevel.DEBUG, "lock and save FileStore");
                SaveResourcesNow();
            }
        }

        /// <summary>
        /// method performs the serialization of server store
        /// </summary>
        private void SaveResourcesNow()
        {
            if (curentlySaving)
            {
                return;
            }
            curentlySaving = true;
            Log.LogMessage("exam.server.filestore", LogLevel.DEBUG, "started saving");
            bool backupExists = false;
            if (Directory.Exists(StaticValues.FileStoreDirectory))
            {
                backupExists = true;
            }
            string backupFolder = null;
            if (backupExists)
            {
                // The backup path is the store directory string with "Copy" appended and a
                // separator added; existing files with the same names are overwritten.
                backupFolder = StaticValues.FileStoreDirectory + "Copy" + Path.DirectorySeparatorChar;
                Log.LogMessage("exam.server.filestore", LogLevel.DEBUG, "Save Resources- backup old saves file={0}", backupFolder);
                try
                {
                    Directory.CreateDirectory(backupFolder);
                    var files = Directory.GetFiles(StaticValues.FileStoreDirectory);
                    foreach (string file in files)
                    {
                        File.Copy(file, backupFolder + Path.GetFileName(file), true);
                    }
                }
                catch (Exception ex)
                {
                    Log.LogMessage("exam.server.filestore", LogLevel.DEBUG, "Exception backing up stores ex={0}", ex.ToString());
                    // A failed backup clears backupExists, so a later save failure will not try to
                    // restore from an incomplete copy.
                    backupExists = false;
                }
            }

            try
            {
                Log.LogMessage("exam.server.filestore", LogLevel.DEBUG, "create directory={0}", StaticValues.FileStoreDirectory);
                if (Directory.Exists(StaticValues.FileStoreDirectory))
                {
                    Directory.Delete(StaticValues.FileStoreDirectory, true);
                }

                Directory.CreateDirectory(StaticValues.FileStoreDirectory);
                // GetKeys returns the IDs sorted ascending, so files are written in ID order.
                uint[] keys = GetKeys();
                foreach (uint key in keys)
                {
                    var item = getFileByID(key);
                    Log.LogMessage("exam.server.filestore", LogLevel.DEBUG, "saving key={0} to={1}", key, item.ToString());
                    // Items without a file name or raw bytes are skipped and are not written to
                    // the new directory.
                    if (item != null && !string.IsNullOrEmpty(item.FileName) && item.rawFile != null)
                    {
                        // File name is "<id>~<name without extension>" plus the store extension.
                        // Example: ID 12 with "report.pdf" gives "12~report" followed by that
                        // extension.
                        var file = StaticValues.FileStoreDirectory + System.IO.Path.DirectorySeparatorChar
                        + item.GetID().ToString() + "~" + System.IO.Path.GetFileNameWithoutExtension(item.FileName) + ExamConstVariables.taltetraExamFileStoreExt;
                        File.WriteAllBytes(file, item.GetByteArray());
                        Log.LogMessage("exam.server.filestore", LogLevel.DEBUG, "saving {0} to={1}", item.FileName, file);

                        // The check reads the written file back and compares the file name, the
                        // raw length and the byte at index 3. It requires more than 3 raw bytes,
                        // so a raw file of 3 bytes or fewer also throws InvalidDataException.
                        AttachmentItem after = AttachmentItem.CreateFromByteArray(Helper.FileReadAllBytesSafe(file));
                        if (after.FileName.Equals(item.FileName) && after.rawFile.Length == item.rawFile.Length && after.rawFile.Length > 3 && item.rawFile.Length > 3
                            && after.rawFile[3] == item.rawFile[3])
                        {
                            Log.LogMessage("exam.server.filestore", LogLevel.DEBUG, "{0} reloaded and IS valid", file);
                        }
                        else
                        {
                            throw new InvalidDataException();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Log.LogMessage("exam.server.filestore", LogLevel.DEBUG, "Exception saving stores ex={0}", ex.ToString());
                // Restoring replaces the whole store directory with the backup copies. A failure
                // while restoring is only logged.
                if (backupExists)
                {
                    try
                    {
                        if (Directory.Exists(StaticValues.FileStoreDirectory))
                        {
                            var files = Directory.GetFiles(StaticValues.FileStoreDirectory);
                            foreach (string file in files)
                            {
                                File.Delete(file);
                            }
                            Directory.Delete(StaticValues.FileStoreDirectory, true);
                        }
                        Directory.CreateDirectory(StaticValues.FileStoreDirectory);
                        var files2 = Directory.GetFiles(backupFolder);
                        foreach (string file in files2)
                        {
                            File.Copy(file, StaticValues.FileStoreDirectory + System.IO.Path.DirectorySeparatorChar + Path.GetFileName(file), true);
                        }
                        Log.LogMessage("exam.server.filestore", LogLevel.DEBUG, "backup stores have been restored");
                        Directory.Delete(backupFolder);
                    }
                    catch (Exception ex2)
                    {
                        Log.LogMessage("exam.server.filestore", LogLevel.DEBUG, "exception restoring backup files ex={0}", ex2.ToString());
                    }
                }
            }

            Log.LogMessage("exam.server.filestore", LogLevel.DEBUG, "finished saving");
            // The flag is cleared whether or not the save succeeded, because both outcomes reach
            // this line.
            curentlySaving = false;
        }

        /// <summary>
        /// method to load the existing store from file
        /// </summary>
        public void InitialRead()
        {
            if (Directory.Exists(StaticValues.FileStoreDirectory))
            {
                foreach (string file in Directory.GetFiles(StaticValues.FileStoreDirectory))
                {
                    Log.LogMessage("exam.server.filestore", LogLevel.DEBUG, "file read in={0}", file);
                    byte[] fileByteArray = Helper.FileReadAllBytesSafe(file);
                    Log.LogMessage("exam.server.filestore", LogLevel.DEBUG, "attachment desiphere");
                    AttachmentItem item = AttachmentItem.CreateFromByteArray(fileByteArray);
                    Log.LogMessage("exam.server.filestore", LogLevel.DEBUG, "attachment desiphered id={0} name={1}", item.GetID(), item.FileName);

                    Log.LogMessage("exam.server.filestore", LogLevel.DEBUG, "attachment adding id={0}", item.GetID());

                    if (fileStore.NextID <= item.GetID())
                    {
                        fileStore.NextID = (uint)item.GetID() + 1;
                    }

                    // updateItem is used instead of addItem so each item keeps the ID stored in
                    // its file, not a newly issued one.
                    fileStore.updateItem(item.GetID(), item);
                    Log.LogMessage("exam.server.filestore", LogLevel.DEBUG, "attachment added to store id={0}", item.GetID());
                }
            }
        }

        /// <summary>
        /// Maps each ID to the summary XML of its item. The map holds every item when iType is
        /// AttachmentType.ANY, otherwise only items whose AttachType equals iType.
        /// </summary>
        public Dictionary<uint, string> GetSummaryXMLOfType(int iType)
        {
            lock (lockObj)
            {
                Dictionary<uint, string> dictionary = new Dictionary<uint, string>();
                uint[] keys = fileStore.GetKeys();
                foreach (uint key in keys)
                {
                    var aItem = fileStore.getByID(key);
                    if (aItem != null)
                    {
                        if (iType == (int)AttachmentType.ANY ||
                            (int)aItem.AttachType == iType)
                        {
                            dictionary.Add(key, AnswerUtils.generateSummaryXML(aItem));
                        }
                    }
                }

                return dictionary;
            }
        }

        public uint[] GetKeys()
        {
            lock (lockObj)
            {
                // A copy of the keys is sorted so callers get IDs in ascending order, whatever
                // order the Dictionary holds them in.
                List<uint> lstIds = new List<uint>(fileStore.GetKeys());
                lstIds.Sort();

                return lstIds.ToArray();
            }
        }

        /// <summary>
        /// Export layout: a 4-byte count from BitConverter (machine byte order), one zero byte,
        /// every item's header in ids order, then every item's raw bytes in the same order.
        /// PopulateFromBinFile reads this same layout back.
        /// </summary>
        public void createBinaryFileFromAttachments(List<uint> ids, string szFileName)
        {
            lock (lockObj)
            {
                try
                {
                    if (!Directory.Exists(Path.GetDirectoryName(szFileName)))
                    {
                        Directory.CreateDirectory(Path.GetDirectoryName(szFileName));
                    }

                    // The target directory is created first if it is missing, so nested output
                    // paths work.
                    using (FileStream fs = new FileStream(szFileName, FileMode.OpenOrCreate, FileAccess.Write))
                    {
                        using (BinaryWriter writer = new BinaryWriter(fs))
                        {
                            // A failure part way through is logged and the writer is still flushed
                            // and closed, so the file can end up holding only some of the items.
                            try
                            {
                                byte[] countAsByteArray = BitConverter.GetBytes(ids.Count);
                                writer.Write(countAsByteArray);
                                writer.Write((byte)0);

                                foreach (uint id in ids)
                                {
                                    Log.LogMessage("exam.server.filestore", LogLevel.DEBUG, "write out file server id={0}", id);
                                    AttachmentItem item = getFileByID(id);
                                    Log.LogMessage("exam.server.filestore", LogLevel.VERBOSE, "write header=" + item);
                                    writer.Write(item.getHeaderAsByteArray());
                                }
                                writer.Flush();

                                foreach (uint id in ids)
                                {
                                    AttachmentItem item = getFileByID(id);
                                    Log.LogMessage("exam.server.filestore", LogLevel.VERBOSE, "write RAW=" + item);
                                    writer.Write(item.getRawFileAsByteArray());
                                    writer.Flush();
                                }
                            }
                            catch (Exception exx)
                            {
                                Log.LogMessage("exam.server.filestore", LogLevel.ERROR,
                                    "filestore FAILED2 to create bytearray from attachment ids error={0}", exx.ToString());
                            }
                            finally
                            {
                                writer.Flush();
                                writer.Close();
                            }

                        }
                    }
                }
                catch (Exception ex)
                {
                    Log.LogMessage("exam.server.filestore", LogLevel.ERROR,
                        "Exception creating save file from attachment ids error={0}", ex.ToString());
                }
            }
        }

        /// <summary>
        /// Imports a file made by createBinaryFileFromAttachments. The file is looked up by name in
        /// a downloads folder under the user's Personal folder, and an empty name means "exam.dat".
        /// A missing file does nothing, and read errors are logged.
        /// </summary>
        public void PopulateFromBinFile(string szFileName)
        {
            lock (lockObj)
            {
                if (string.IsNullOrEmpty(szFileName))
                {
                    szFileName = "exam.dat";
                }

                if (File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.Personal) + @"\TaltetraDownloads\" + szFileName))
                {
                    try
                    {
                        using (FileStream fs = new FileStream(Environment.GetFolderPath(Environment.SpecialFolder.Personal) + @"\TaltetraDownloads\" + szFileName, FileMode.Open, FileAccess.Read))
                        {
                            using (BinaryReader reader = new BinaryReader(fs))
                            {

                                // Reads the 4-byte count, then skips the zero separator byte
                                // written after it.
                                byte[] btmpCount = reader.ReadBytes(4);
                                reader.ReadByte();
                                int iCount = BitConverter.ToInt32(btmpCount, 0);
                                List<uint> headerIds = new List<uint>();
                                // Reads all headers first, adds each item under its own ID, and
                                // keeps the IDs in file order while raising NextID past them.
                                for (int i = 0; i < iCount; i++)
                                {
                                    AttachmentItem item = AttachmentItem.CreateFromHeaderByteArray(reader);
                                    Log.LogMessage("exam.server.filestore", LogLevel.VERBOSE, "basic loaded=" + item);
                                    if (fileStore.NextID <= item.GetID())
                                    {
                                        fileStore.NextID = (uint)item.GetID() + 1;
                                    }
                                    fileStore.updateItem((uint)item.GetID(), item);
                                    headerIds.Add((uint)item.GetID());
                                }

                                uint[] ids = headerIds.ToArray();
                                // The raw data follows the headers in the same order, so the i-th
                                // raw block belongs to the i-th header read.
                                for (int i = 0; i < iCount; i++)
                                {
                                    AttachmentItem item = fileStore.getByID(ids[i]);

                                    Log.LogMessage("exam.server.filestore", LogLevel.VERBOSE, "pre-Read RAW id=" + ids[i] + " =" + item);
                                    item.ReadRawFileFromByteArray(reader);
                                    Log.LogMessage("exam.server.filestore", LogLevel.VERBOSE, "post-read RAW id=" + ids[i] + " =" + item);
                                }

                                reader.Close();
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Log.LogMessage("exam.server.servicectrl", LogLevel.ERROR, "Exception reading file to populate from its byte[] ex={0}", ex.ToString());
                    }
                }
            }
        }

        #endregion

        /// <summary>
        /// Sets this store's NextID from another store so both issue IDs from the same next value;
        /// only this store's lock is taken.
        /// </summary>
        internal void CopyNextID(ServerFileStore serverFileStore)
        {
            lock (lockObj)
            {
                fileStore.NextID = serverFileStore.fileStore.NextID;
            }
        }
    }
}
