/*
 * Keeps exam attachments in memory under numeric ids, persists them to a directory, and packs them
 * into a single binary file for transfer. ServerStore<T> is a plain id-to-item map with a rising
 * id counter, where uint.MaxValue acts as the null id. ServerFileStore wraps one such map for
 * AttachmentItem and serialises its operations on lockObj. Changes go through flagNeedsSaving,
 * whose 30-second timer writes the store to disk with a backup and restore step. InitialRead and
 * PopulateFromBinFile load items back, and each raises the counter so new ids do not collide with
 * loaded ones.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using examdata.client.examProperties;
using stores;
using System.Timers;
using System.IO;
using System.Threading;
using utils;
using examdata;
using examdata.client.examProperties.answers;
using System.Drawing;

namespace serverstores
{
    /// <summary>
    /// Generic id-keyed map. It is not synchronised itself, so ServerFileStore calls it under its
    /// own lock.
    /// </summary>
    public class ServerStore<T>
    {
        /// <summary>
        /// Next id to hand out. It is internal so ServerFileStore can read it as the upper bound
        /// for valid ids and raise it after loading items with their own ids.
        /// </summary>
        internal uint _nextID;
        private Dictionary<uint, T> getStoreMap()
        {
            return storeMap;
        }
        /// <summary>
        /// Holds each stored item under the id it was given. Ids are not reused after removal
        /// because _nextID only moves forward here.
        /// </summary>
        Dictionary<uint, T> storeMap = new Dictionary<uint,T>();

        public ServerStore()
        {
            utils.Log.LogMessage("Exam.serverstore", LogLevel.LOGDEBUG, "new ServerStore<{0}> reset map ready for loading", typeof(T));
            resetMap();
        }

        internal void resetMap()
        {
            storeMap.Clear();
        }

        // Next id goes up for each new store added
        private uint incrementNextID()
        {
            // Post-increment pattern: the counter is bumped first and the old value is returned by
            // subtracting one. For example, with _nextID at 5 this returns 5 and leaves 6.
            _nextID++;
            if (_nextID == uint.MaxValue)
            {
                // skip this value as it will be used as a null
                _nextID++;
            }
            return _nextID - 1;
        }

        // add an item to the store and return the index
        internal uint addItem(T item)
        {
            // A null item is not stored. The reserved null id is returned instead, which getByID
            // also treats as "no item".
            if (item == null)
            {
                return uint.MaxValue;
            }
            uint index = incrementNextID();
            // Dictionary.Add throws if the key already exists. This can only happen if _nextID was
            // moved back below a key already in the map.
            storeMap.Add(index, item);
            return index;
        }

        // update Store item at a particular index
        internal void updateItem(uint index, T updatedItem)
        {
            // Removing then adding overwrites an existing entry, or inserts a new one if the index
            // was absent. Loaders depend on this to place items at their saved ids.
            if (storeMap.ContainsKey(index))
            {
                storeMap.Remove(index);
            }
            storeMap.Add(index, updatedItem);
        }

        // return an item from a particular index
        internal T getByID(uint iID)
        {
            // The reserved null id short-circuits to default(T), which is null for reference types
            // such as AttachmentItem.
            if (iID == uint.MaxValue)
            { 
                return default(T); 
            }
            if (storeMap.ContainsKey(iID))
            {
                return storeMap[iID];
            }
            else
            {
                return default(T);
            }
        }

        // return a copy of the keys of this store at this time
        internal uint[] GetKeys()
        {
            // Copies the keys into a new array so callers can add or remove items while looping
            // over the snapshot without breaking the dictionary enumerator.
            uint[] array = new uint[storeMap.Keys.Count];
            storeMap.Keys.CopyTo(array, 0);
            return array;
        }


        // Remove specified item
        internal void removeItem(uint key)
        {
            // Removing an absent key is a silent no-op.
            if (storeMap.ContainsKey(key))
            {
                storeMap.Remove(key);
            }
        }
    }


    /// <summary>
    /// Attachment store used by the server. Every mutating call ends in flagNeedsSaving, so disk
    /// writes are batched by the save timer rather than made per change.
    /// </summary>
    public class ServerFileStore : IFileStore
    {
        // tags used to construct XML for file transfer 
        public const string XML_ClassTag = "FILESTORE";
        public const string XML_FileTag = "File";
        public const string XML_FileIDTag = "FileID";

        /// <summary>
        /// Guards fileStore and the save path. C# locks are re-entrant on the same thread, so
        /// SaveResourcesNow can call getFileByID and GetKeys, which take this lock again, while
        /// lockStoreAndSaveNow already holds it.
        /// </summary>
        public object lockObj = new Object();
        ServerStore<AttachmentItem> fileStore;
        /// <summary>
        /// When true, flagNeedsSaving returns at once, so loading does not schedule a save.
        /// </summary>
        bool loadingStore = false;
        System.Timers.Timer saveTimer = new System.Timers.Timer();
        /// <summary>
        /// Time of the first change in the current pending batch. flagNeedsSaving uses it to force
        /// a save once a batch has been pending for more than 30 minutes.
        /// </summary>
        DateTime saveFirstRequest;
        internal ServerFileStore()
        {
            fileStore = new ServerStore<AttachmentItem>();
        }

        /// <summary>
        /// The item's id is set to _nextID before addItem, and addItem keys it under that same
        /// pre-increment value. Holding the lock across both calls keeps another thread from taking
        /// the id in between.
        /// </summary>
        public AttachmentItem addFile(AttachmentItem item)
        {
            lock (lockObj)
            {
                item.SetID(fileStore._nextID);
                fileStore.addItem(item);
                flagNeedsSaving();
            }
            Log.LogMessage("exam.server.filestore", LogLevel.LOGINFO, "file Added {0}", item.GetID());
            return item;
        }

        /// <summary>
        /// Returns true for any id except the null id, whether or not an item was present. A save
        /// is scheduled either way.
        /// </summary>
        public bool removeFile(uint id)
        {
            if (id == uint.MaxValue)
            {
                return false;
            }
            bool bReturn;
            lock (lockObj)
            {
                fileStore.removeItem(id);
                flagNeedsSaving();
                bReturn = true;
            }
            return bReturn;
        }

        /// <summary>
        /// Builds a new AttachmentItem from a received file and the sent metadata, without adding
        /// it to the store. Callers pass the result to updateFile. It returns null if the file is
        /// missing or any parse or read fails, because the exception is logged and swallowed.
        /// </summary>
        public AttachmentItem UpdateFileFromDat(uint curInd, string receivePath, string attachmentName, string attachmenttype, string attachmentSize)
        {
            if (File.Exists(receivePath))
            {
                lock (lockObj)
                {
                    try
                    {
                        AttachmentItem aItem = new AttachmentItem(curInd);
                        aItem.FileName = attachmentName;

                        // Enum.Parse takes the type name as text and throws if it matches no
                        // AttachmentType member, which lands in the catch below.
                        aItem.AttachType = (AttachmentType)Enum.Parse(typeof(AttachmentType), attachmenttype);
                        // The size is expected as "width,height". For example, "640,480" gives
                        // Size(640, 480). A string with fewer than two parts or non-numbers throws
                        // and returns null.
                        String[] splits = attachmentSize.Split(',');
                        aItem.size = new Size(Int32.Parse(splits[0]), Int32.Parse(splits[1]));

                        Log.LogMessage("exam.server.service", LogLevel.EXTENDEDINFO, "server read from dat=" + receivePath);

                        aItem.rawFile = Helper.FileReadAllBytesSafe(receivePath);
                        return aItem;
                    }
                    catch (Exception ex)
                    {
                        Log.LogMessage("exam.server.servicectrl", LogLevel.LOGERROR, "Exception reading file to update from ex={0}", ex.ToString());
                    }
                }
                
            }
            return null;
        }


        /// <summary>
        /// Replaces or inserts the item at an already issued id. The null id is ignored.
        /// </summary>
        public void updateFile(uint index,AttachmentItem attachmentItem)
        {
            Log.LogMessage("exam.server.filestore", LogLevel.LOGVERBOSE, "ServerFileStore.updateFile id={0} raw={1}",
                index, attachmentItem.rawFile==null?null:""+attachmentItem.rawFile.Length);
            if (index == uint.MaxValue)
            {
                return;
            }
            // Only ids below the counter have been issued. For example, with _nextID at 3, indexes
            // 0 to 2 are accepted and 3 throws. This check runs before the lock.
            if (index >= fileStore._nextID)
            {
                throw new IndexOutOfRangeException(
                    String.Format("server updateFile curind={0} should be below {1}", index, fileStore._nextID));
            }

            lock (lockObj)
            {
                Log.LogMessage("exam.server.filestore", LogLevel.EXTENDEDINFO, "update item id=" + index + " =" + attachmentItem.ToString());

                fileStore.updateItem(index, attachmentItem); 
                flagNeedsSaving();
            }
        }

        /// <summary>
        /// Returns one entry per requested id, in the same order. Missing items give a null image
        /// so positions still line up with the input. An id at or above _nextID makes getFileByID
        /// throw, which ends the whole call.
        /// </summary>
        public List<System.Drawing.Image> GetThumbnails(UInt32[] IDS)
        {
            List<System.Drawing.Image> returnedList = new List<System.Drawing.Image>();
            lock (lockObj)
            {
                foreach (UInt32 Id in IDS)
                {
                    AttachmentItem fileItem = getFileByID(Id);
                    returnedList.Add(fileItem != null ? fileItem.getThumbnailIcon() : null);
                }
            }
            return returnedList;
        }

        /// <summary>
        /// Returns null for the null id or for an issued id that has since been removed. It throws
        /// for an id that was never issued.
        /// </summary>
        public AttachmentItem getFileByID(UInt32 iID)
        {
            lock (lockObj)
            {
                if (iID == uint.MaxValue)
                {
                    Log.LogMessage("Exam.server.filestore", LogLevel.LOGTOSCREEN, "getfilebyid({0}) null", iID);
                    return null;
                }

                Log.LogMessage("Exam.server.filestore", LogLevel.LOGTOSCREEN, "getfilebyid({0}) nextid={1}", iID, fileStore._nextID);

                // Separates "never issued" (exception) from "removed or absent" (null from getByID
                // below).
                if (iID >= fileStore._nextID)
                {
                    throw new IndexOutOfRangeException(
                        String.Format("server getFileByID curind={0} should be below {1}", iID, fileStore._nextID));
                }

                AttachmentItem fileItem = fileStore.getByID(iID);

                Log.LogMessage("Exam.server.filestore", LogLevel.LOGTOSCREEN, "getfilebyid({0}) return={1}", iID, fileItem!=null?fileItem.FileName:null);

                return fileItem;
            }
        }

        // resources save/load
        /// <summary>
        /// Starts the storage save timer - delays the actual save for save efficency (example multiple things changing at once)
        /// </summary>
        public void flagNeedsSaving()
        {
            // Restarting the timer on every call debounces saves, so a burst of changes is written
            // once, 30 seconds after the last of them.
            if (loadingStore)
            {
                // no need to flag saving on store load!
                return;
            }
            // A disabled timer means no save is pending. That starts a new batch: its start time
            // is recorded and the one-shot handler is attached.
            if (!saveTimer.Enabled)
            {
                Log.LogMessage("exam.server.filestore", LogLevel.LOGVERBOSE, "file saveTimer init");
                saveFirstRequest = DateTime.Now;
                // With AutoReset off, the timer fires Elapsed once per start rather than every
                // interval.
                saveTimer.AutoReset = false;
                saveTimer.Elapsed += new ElapsedEventHandler(SaveResources);
            }
            saveTimer.Stop();
            saveTimer.Interval = 1000 * 30; // 30 seconds
            saveTimer.Start();
            Log.LogMessage("exam.server.filestore", LogLevel.LOGVERBOSE, "file saveTimer started {0}", DateTime.Now);
            // Upper bound on debounce delay. For example, with a change every 20 seconds the timer
            // never elapses, so the first call after 30 minutes of pending changes saves at once
            // through ForceSerializeIfNeeded. That works because the timer was just started and is
            // therefore enabled.
            if ((DateTime.Now - saveFirstRequest).TotalMinutes > 30)
            {
                ForceSerializeIfNeeded();
            }
        }

        /// <summary>
        /// Runs on a timer thread-pool thread when the debounce interval passes. It takes lockObj
        /// through lockStoreAndSaveNow before touching the store.
        /// </summary>
        private void SaveResources(object sender, ElapsedEventArgs e)
        {
            Log.LogMessage("exam.server.filestore", LogLevel.LOGVERBOSE, "savetime elapsed - FileStore");
            lockStoreAndSaveNow();
            // Detaches the handler so the next batch's attach in flagNeedsSaving does not leave
            // two subscriptions. A new delegate with the same target and method compares equal, so
            // this removes the one attached earlier.
            saveTimer.Elapsed -= new ElapsedEventHandler(SaveResources);
        }
        
        // saves now if a save is pending
        public void ForceSerializeIfNeeded()
        {
            // An enabled timer means a save is pending. Stopping it first keeps the timer from
            // firing a second save after this one.
            if (saveTimer != null && saveTimer.Enabled)
            {
                saveTimer.Stop();
                Log.LogMessage("exam.server.filestore", LogLevel.LOGVERBOSE, "savetime forced save FileStore");
                lockStoreAndSaveNow();
            }
        }

        // lock thread and save
        public void lockStoreAndSaveNow()
        {
            // Holding lockObj for the whole save keeps the store from changing while files are
            // written and checked.
            lock (lockObj)
            {
                Log.LogMessage("exam.server.filestore", LogLevel.LOGVERBOSE, "lock and save FileStore");
                SaveResourcesNow();
            }
        }

        /// <summary>
        /// Re-entrancy guard. A nested call on the thread that already holds lockObj skips the save
        /// instead of rewriting the directory mid-save.
        /// </summary>
        bool curentlySaving = false;
        private void SaveResourcesNow()
        {
            if (!curentlySaving)
            { 
                curentlySaving = true;
                Log.LogMessage("exam.server.filestore", LogLevel.LOGVERBOSE, "started saving");
                bool saveDateContents = false;
                // A backup is only worth taking, and a restore only possible, when a previous save
                // directory exists.
                if (Directory.Exists(StaticValues.FileStoreDirectory))
                {
                    // only save if there is something there already
                    saveDateContents = true;
                }
                String backupDir = null;
                if (saveDateContents)
                {
                    // The backup directory name is the store directory path with "Copy\" appended.
                    // If copying fails, saveDateContents is cleared, so no restore is tried later.
                    backupDir = StaticValues.FileStoreDirectory + @"Copy\";
                    Log.LogMessage("exam.server.filestore", LogLevel.LOGVERBOSE, "Save Resources- backup old saves file={0}", backupDir);
                    try
                    {
                        Directory.CreateDirectory(backupDir);
                        foreach (String oldFile in Directory.GetFiles(StaticValues.FileStoreDirectory))
                        {
                            File.Copy(oldFile, backupDir + Path.GetFileName(oldFile), true);
                        }
                    }
                    catch (Exception exp)
                    {
                        Log.LogMessage("exam.server.filestore", LogLevel.LOGVERBOSE, "Exception backing up stores ex={0}", exp.ToString());
                        saveDateContents = false;
                    }
                }


                try
                {
                    Log.LogMessage("exam.server.filestore", LogLevel.LOGVERBOSE, "create directory={0}", StaticValues.FileStoreDirectory);
                    // The store directory is deleted and rebuilt, so after a successful save it
                    // holds exactly one file per saved item.
                    if (Directory.Exists(StaticValues.FileStoreDirectory))
                    {
                        Directory.Delete(StaticValues.FileStoreDirectory, true);
                    }
                    Directory.CreateDirectory(StaticValues.FileStoreDirectory);
                    // GetKeys returns ids in ascending order, so files are written in id order.
                    foreach (UInt32 key in GetKeys())
                    {
                        AttachmentItem attachment=getFileByID(key);
                        Log.LogMessage("exam.server.filestore", LogLevel.LOGVERBOSE, 
                            "saving key={0} to={1}", key, attachment.ToString());
                        // Items without a file name or raw content are skipped and not written to
                        // disk.
                        if (attachment != null && !String.IsNullOrEmpty(attachment.FileName) && attachment.rawFile != null)
                        {
                            // The file name starts with the item's id and a tilde, then the
                            // original name without its extension, plus the store extension. This
                            // keeps names unique per id.
                            String fileNamePath = StaticValues.FileStoreDirectory + Path.DirectorySeparatorChar + attachment.GetID() + "~" + Path.GetFileNameWithoutExtension(attachment.FileName) + ExamConstVariables.taltetraExamFileStoreExt;
                            System.IO.File.WriteAllBytes(fileNamePath, attachment.GetByteArray());

                            Log.LogMessage("exam.server.filestore", LogLevel.LOGVERBOSE,
                                "saving {0} to={1}", attachment.FileName, fileNamePath);

                            // checking file can be read in correctly
                            byte[] fileBytes = Helper.FileReadAllBytesSafe(fileNamePath);
                            // Each written file is read back at once and compared on file name,
                            // raw length and the byte at index 3. Raw content of 3 bytes or fewer
                            // also fails, because InvalidDataException moves control to the
                            // restore branch.
                            AttachmentItem reloadedAttachment = AttachmentItem.CreateFromByteArray(fileBytes);
                            if (!reloadedAttachment.FileName.Equals(attachment.FileName)
                                || reloadedAttachment.rawFile.Length != attachment.rawFile.Length
                                || reloadedAttachment.rawFile.Length <= 3
                                || attachment.rawFile.Length <= 3
                                || reloadedAttachment.rawFile[3] != attachment.rawFile[3])
                            {
                                throw new InvalidDataException();
                            }

                            Log.LogMessage("exam.server.filestore", LogLevel.LOGVERBOSE, 
                                "{0} reloaded and IS valid", fileNamePath);
                        }


                    } 
                }
                catch (Exception e)
                {
                    Log.LogMessage("exam.server.filestore", LogLevel.LOGVERBOSE, "Exception saving stores ex={0}", e.ToString());
                    // On any failure during the save, the store directory is emptied and refilled
                    // from the backup copy, but only if a backup was made. Restore errors are
                    // logged and not rethrown.
                    if (saveDateContents)
                    {
                        try
                        {
                            if (Directory.Exists(StaticValues.FileStoreDirectory))
                            {
                                foreach (String oldFileToClear in Directory.GetFiles(StaticValues.FileStoreDirectory))
                                {
                                    File.Delete(oldFileToClear);
                                }
                                Directory.Delete(StaticValues.FileStoreDirectory, true);
                            }
                            Directory.CreateDirectory(StaticValues.FileStoreDirectory);
                            foreach (String oldFile in Directory.GetFiles(backupDir))
                            {
                                File.Copy(oldFile, StaticValues.FileStoreDirectory + Path.DirectorySeparatorChar + Path.GetFileName(oldFile), true);
                            }
                            Log.LogMessage("exam.server.filestore", LogLevel.LOGVERBOSE, "backup stores have been restored");
                            Directory.Delete(backupDir);
                        }
                        catch (Exception exp)
                        {
                            Log.LogMessage("exam.server.filestore", LogLevel.LOGVERBOSE, "exception restoring backup files ex={0}", exp.ToString());
                        }
                    }
                }
                Log.LogMessage("exam.server.filestore", LogLevel.LOGVERBOSE, "finished saving");
                curentlySaving = false;
            }
        }

        /// <summary>
        /// Loads every file in the store directory into the map at its saved id. Files that decode
        /// to null are skipped. It neither takes lockObj nor schedules a save.
        /// </summary>
        public void InitialRead()
        {
            if (Directory.Exists(StaticValues.FileStoreDirectory))
            {
                String[] fileList = Directory.GetFiles(StaticValues.FileStoreDirectory);
                foreach (String file in fileList)
                {
                    Log.LogMessage("exam.server.filestore", LogLevel.LOGVERBOSE, "file read in={0}", file);

                    byte[] allBytes = Helper.FileReadAllBytesSafe(file);
                    Log.LogMessage("exam.server.filestore", LogLevel.LOGVERBOSE, "attachment desiphere");

                    AttachmentItem attachment = AttachmentItem.CreateFromByteArray(allBytes);
                    if (attachment == null)
                        continue;
                    Log.LogMessage("exam.server.filestore", LogLevel.LOGVERBOSE, "attachment desiphered id={0} name={1}", attachment.GetID(), attachment.FileName);


                    Log.LogMessage("exam.server.filestore", LogLevel.LOGVERBOSE, "attachment adding id={0}", attachment.GetID());

                    // Raises the counter past the largest loaded id. For example, files with ids 0
                    // and 4 leave _nextID at 5, so the next addFile gets id 5.
                    if (fileStore._nextID <= attachment.GetID())
                    {
                        fileStore._nextID = attachment.GetID() + 1;
                    }
                    fileStore.updateItem(attachment.GetID(), attachment);

                    Log.LogMessage("exam.server.filestore", LogLevel.LOGVERBOSE, "attachment added to store id={0}", attachment.GetID());

                }
            }
        }


        /// <summary>
        /// Maps each matching id to its summary XML. Items removed from the map are skipped.
        /// </summary>
        public Dictionary<UInt32, String> GetSummaryXMLOfType(int iType)
        {
            Dictionary<UInt32, String> metaList;
            lock (lockObj)
            {
                metaList = new Dictionary<uint, String>();
                foreach (UInt32 key in fileStore.GetKeys())
                {
                    AttachmentItem attachmentItem = fileStore.getByID(key);
                    if (attachmentItem != null)
                    {
                        // Passing KnownLength as the type acts as a wildcard, so every item
                        // matches. Otherwise only items whose AttachType equals iType are
                        // included.
                        if (iType == (int)AttachmentType.KnownLength || (int)attachmentItem.AttachType == iType)
                        {
                            metaList.Add(key, AnswerUtils.generateSummaryXML(attachmentItem));
                        }
                    }
                }
            }
            return metaList;
        }
        
        /// <summary>
        /// Returns a sorted snapshot. Keys come from the dictionary in no set order, so sorting
        /// gives callers a stable ascending id list.
        /// </summary>
        public UInt32[] GetKeys()
        {
            List<UInt32> keyList;
            lock (lockObj)
            {
                keyList = new List<uint>(fileStore.GetKeys());
                keyList.Sort();
            }
            return keyList.ToArray(); ;
        }


        /// <summary>
        /// Writes the chosen attachments into one file: a 4-byte count, one zero byte for an empty
        /// name, every item's header in list order, then every item's raw content in the same
        /// order. PopulateFromBinFile reads this layout and depends on that order.
        /// </summary>
        public void createBinaryFileFromAttachments(List<UInt32> ids, String szFileName)
        {
            lock (lockObj)
            {
                try
                {
                    if (!Directory.Exists(Path.GetDirectoryName(szFileName)))
                    {
                        Directory.CreateDirectory(Path.GetDirectoryName(szFileName));
                    }
                    //create the file
                    using (FileStream fstream = new FileStream(szFileName, FileMode.OpenOrCreate, FileAccess.Write))
                    {
                        using (BinaryWriter writer = new BinaryWriter(fstream))
                        {
                            try
                            {
                                UnicodeEncoding encoding = new UnicodeEncoding();

                                // write all the headers first
                                byte[] h = BitConverter.GetBytes(ids.Count);
                                // BitConverter writes the int count in the machine's byte order.
                                // The reader decodes it with BitConverter as well.
                                writer.Write(h);

                                // empty name length
                                writer.Write((byte)0);

                                // Headers are all written before any raw data, so the reader can
                                // create every item first and then fill in content. An id with no
                                // item makes attachmentItem null, and the header call throws.
                                foreach (UInt32 attachmentUsedID in ids)
                                {
                                    Log.LogMessage("exam.server.filestore", LogLevel.LOGVERBOSE, "write out file server id={0}", attachmentUsedID);
                                    AttachmentItem attachmentItem = getFileByID(attachmentUsedID);
                                    Log.LogMessage("exam.server.filestore", LogLevel.EXTENDEDINFO, "write header=" + attachmentItem);

                                    byte[] header = attachmentItem.getHeaderAsByteArray();
                                    writer.Write(header);
                                }
                                writer.Flush();
                                // Raw content follows in the same order as the header list.
                                // PopulateFromBinFile relies on this order to match each block to
                                // its item.
                                foreach (UInt32 attachmentUsedID in ids)
                                {
                                    AttachmentItem attachmentItem = getFileByID(attachmentUsedID);

                                    Log.LogMessage("exam.server.filestore", LogLevel.EXTENDEDINFO, "write RAW=" + attachmentItem);

                                    writer.Write(attachmentItem.getRawFileAsByteArray());
                                    writer.Flush();
                                }
                            }
                            catch (Exception e)
                            {
                                Log.LogMessage("exam.server.filestore",LogLevel.LOGERROR,"filestore FAILED2 to create bytearray from attachment ids error={0}",e.ToString());
                                throw;
                            }
                            finally
                            {
                                writer.Flush();
                                writer.Close();
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    Log.LogMessage("exam.server.filestore",LogLevel.LOGERROR,"Exception creating save file from attachment ids error={0}",e.ToString());
                    // The caller is told, and a part-written file is not left to be sent.
                    if (File.Exists(szFileName)) File.Delete(szFileName);
                    throw;
                }

            }
        }

        /// <summary>
        /// Loads attachments from a file written by createBinaryFileFromAttachments into this store
        /// at their saved ids. Errors are logged and not rethrown, so items read before a failure
        /// stay in the store.
        /// </summary>
        public void PopulateFromBinFile(String szFileName)
        {
            lock (lockObj)
            {
                if (String.IsNullOrEmpty(szFileName))
                {
                    szFileName = "exam.dat";
                }

                // Only a name is taken. The file is looked up under the TaltetraDownloads folder
                // in the user's personal folder, and "exam.dat" is used when no name is given.
                String pathFileName = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + @"\TaltetraDownloads\" + szFileName;
                if (File.Exists(pathFileName))
                {

                    // read out the file
                    try
                    {
                        using (FileStream fstream = new FileStream(pathFileName, FileMode.Open, FileAccess.Read))
                        {
                            using (BinaryReader reader = new BinaryReader(fstream))
                            {
                                // The 4-byte count and the one zero byte mirror the header written
                                // by createBinaryFileFromAttachments.
                                byte[] bytes1 = reader.ReadBytes(4);
                                reader.ReadByte(); // empty name length, always 0
                                int count = BitConverter.ToInt32(bytes1, 0);
                                UnicodeEncoding encoding = new UnicodeEncoding();
                                UInt32[] keys = new UInt32[count];
                                // The first pass creates each item from its header, raises _nextID
                                // past its id, and records the id in file order in keys. The
                                // second pass uses keys to attach raw data to the matching item.
                                for (int i = 0; i < count; i++)
                                {
                                    AttachmentItem attachmentItem = AttachmentItem.CreateFromHeaderByteArray(reader);
                                    Log.LogMessage("exam.server.filestore", LogLevel.EXTENDEDINFO, "basic loaded=" + attachmentItem);

                                    if (fileStore._nextID <= attachmentItem.GetID())
                                    {
                                        fileStore._nextID = attachmentItem.GetID() + 1;
                                    }
                                    fileStore.updateItem(attachmentItem.GetID(), attachmentItem);
                                    keys[i] = attachmentItem.GetID();
                                }
                                // Raw data is read in the same order as the headers in the file.
                                for (int i = 0; i < count; i++)
                                {
                                    AttachmentItem attachmentItem = fileStore.getByID(keys[i]);

                                    Log.LogMessage("exam.server.filestore", LogLevel.EXTENDEDINFO, "pre-Read RAW id=" + keys[i] + " =" + attachmentItem);

                                    attachmentItem.ReadRawFileFromByteArray(reader);

                                    Log.LogMessage("exam.server.filestore", LogLevel.EXTENDEDINFO, "post-read RAW id=" + keys[i] + " =" + attachmentItem);

                                }

                                reader.Close();

                            }
                        }
                    }
                    catch (Exception e)
                    {
                        Log.LogMessage("exam.server.servicectrl", LogLevel.LOGERROR, "Exception reading file to populate from its byte[] ex={0}", e.ToString());
                    }
                }
            }
        }

        /// <summary>
        /// Copies another store's id counter into this one, so ids issued here continue from where
        /// that store left off. Only this store's lock is taken.
        /// </summary>
        internal void CopyNextID(ServerFileStore serverFileStore)
        {
            lock (lockObj)
            {
                fileStore._nextID = serverFileStore.fileStore._nextID;
            }
        }
    }
}
