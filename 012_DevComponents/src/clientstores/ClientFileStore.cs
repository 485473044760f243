/*
 * Keeps an exam's attachment items in a ClientStore cache keyed by uint ID. When a ClientShell is
 * present, work is forwarded to it. Without one, in stand-alone mode, the whole set is loaded from
 * and saved to a single binary file. Lookups fill the cache lazily: stand-alone mode reloads the
 * file when the cache is empty, while shell mode asks the shell for a caret-delimited reply,
 * builds the item from its XML part and pulls the raw bytes to a local receive path. Saving writes
 * a count, a zero byte, all headers and then all payloads in one ID order, reads the file back
 * into a throwaway store to check it, and restores a backup copy if anything throws.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;
using System.IO;
using System.Xml;
using System.Security.Principal;
using System.Diagnostics;
using System.Text;

using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using utils;
using stores;
using ClientExam;
namespace clientstores
{
    //Store of Files for the Exam.. creating Exam Properties may add item downloads
    public class ClientFileStore : IFileStore
    {
        /// <summary>
        /// Taken only by getFileByID; the other members read and write files without it.
        /// </summary>
        private Object oLockMe = new Object();
        public const String XML_ClassTag = "FILESTORE";
        public const String XML_FileTag = "File";
        public const String XML_FileIDTag = "FileID";

        /// <summary>
        /// In shell mode this can hold null placeholders added by GetKeys until getFileByID fetches
        /// the real item.
        /// </summary>
        private ClientStore<AttachmentItem> files;
        private ClientShell _clientshell;
        /// <summary>
        /// Full path of the stand-alone store file; the StorePath setter rebuilds it from a new
        /// directory prefix.
        /// </summary>
        private String _storePath = StaticValues.StandAloneMassStoreDir + StaticValues.FileStoreName + ExamConstVariables.taltetraExamFileStoreExt;
        /// <summary>
        /// When false, LoadStandAlone and SaveAllResources do nothing, so the store never touches
        /// the disk file.
        /// </summary>
        private Boolean _StandAlone = false;

        /// <summary>
        /// A null clientShell routes addFile and lookups to local handling; SaveNow builds such a
        /// store with StandAlone false only to check a written file.
        /// </summary>
        internal ClientFileStore(ClientShell clientShell,Boolean StandAlone)
        {
            
            _clientshell = clientShell;
            _StandAlone = StandAlone;
            files = new ClientStore<AttachmentItem>();
        }

       

       

        
        /// <summary>
        /// Without a shell, the item gets the next free ID (one above the highest key, 0 when
        /// empty), is cached and the store is saved. With a shell, the shell's returned item is
        /// given back without being cached here.
        /// </summary>
        public AttachmentItem addFile(AttachmentItem item)
        {
            Log.LogMessage("exam.client.filestore", LogLevel.Backend, "ClientFileStore.addFile");
            if (_clientshell == null)
            {
                // Loading first means that, in stand-alone mode, getNextID counts the keys already
                // saved on disk instead of starting again at 0.
                LoadStandAlone();     
                    
                uint ID = files.getNextID();
                item.SetID(ID);
                files.updateItem(ID, item);
                SaveAllResources(_storePath);
                return item;
            }
            else
            {
                AttachmentItem addedItem = _clientshell.AddFile(item);
                return addedItem;
            }
        }
       
        
         
        /// <summary>
        /// Only the shell holds pending-add state, so without a shell there is nothing to undo.
        /// </summary>
        public void CancelAddFile()
        {

            Log.LogMessage("exam.client.filestore", LogLevel.Backend, "ClientFileStore.canceladdfile");
     
                if (_clientshell != null)
                {
                    _clientshell.CancelAddFile();
                }
          
        }
         
        /// <summary>
        /// Removal goes only through the shell. The cached entry is dropped only when the shell's
        /// reply parses as true (Boolean.TryParse ignores case). With no shell or the MaxValue ID,
        /// nothing changes and false is returned.
        /// </summary>
        public Boolean removeFile(UInt32 id)
        {
            if (id != UInt32.MaxValue && _clientshell != null)
            {
                Boolean result=false;
                if (Boolean.TryParse(_clientshell.removeFileById(id), out result) && result)
                {
                    files.removeItem(id);
                    return true;
                }
            }
            return false;
        }

        public void updateFile(UInt32 iID, AttachmentItem attachmentItem){
            // Logs the raw byte count, or null when the item has no bytes loaded.
            Log.LogMessage("exam.client.filestore", LogLevel.VerboseMed, "ClientFileStore.updateFile id={0} raw={1}", iID,attachmentItem.rawFile==null?null:""+attachmentItem.rawFile.Length);

            // UInt32.MaxValue serves as the no-ID value here, in getFileByID and in
            // ClientStore.getByID.
            if (iID != UInt32.MaxValue)
            {
                // Must run before updateItem: LoadStandAlone reads the disk only into an empty
                // cache, so updating first would leave one entry and the save would write only
                // that item.
                LoadStandAlone();

                files.updateItem(iID, attachmentItem);
                // With a shell, the shell is told of the change. Without one, the save still
                // writes only in stand-alone mode.
                if (_clientshell != null)
                {
                    _clientshell.updateFile(iID, attachmentItem);
                }else
                    SaveAllResources(StorePath);
            }
        }
          
        /// <summary>
        /// Returns the cached item. On a miss with a shell, it builds the item from the shell's
        /// reply and pulls its bytes. Returns null for MaxValue, for unknown IDs without a shell,
        /// for an empty reply, or when the pulled file cannot be read.
        /// </summary>
        public AttachmentItem getFileByID(UInt32 iID)
        {
            Log.LogMessage("exam.client.filestore", LogLevel.VerboseMed, "get lock getFileById({0}) stack={1}", iID,System.Environment.StackTrace);
            // The lock covers the whole fetch, including the pull, so a second caller for the same
            // ID waits and then finds the item already cached.
            lock (oLockMe)
            {
                Log.LogMessage("exam.client.filestore", LogLevel.VerboseMed, "GOT lock getFileById({0})", iID);
                if (iID != UInt32.MaxValue)
                {
                    if (_clientshell == null)
                    {
                        LoadStandAlone();
                    }
                    AttachmentItem result = files.getByID(iID);
                    Log.LogMessage("exam.client.filestore", LogLevel.VerboseMed, "getFile({0})={1}", iID, (result!=null)?result.FileName:null);
                    // Null placeholders added by GetKeys also reach this branch, so the first real
                    // lookup of such a key fetches it.
                    if ((result == null) && (_clientshell != null))
                    {
                        Log.LogMessage("exam.client.filestore", LogLevel.Backend, "getFileFromServer({0})", iID);
                        String serverResponse = _clientshell.getFileById(iID);

                        if (String.IsNullOrEmpty(serverResponse))
                            Log.LogMessage("exam.client.filestore", LogLevel.Backend, "getFileFromServer({0}) responce={1}", iID, serverResponse);
                        else
                        {
                            Log.LogMessage("exam.client.filestore", LogLevel.Backend, "getFileFromServer({0}) responce={1}{2}", iID, serverResponse.Substring(0,20),serverResponse.Substring(serverResponse.Length-20,19));
                            

                            //format is sender^source(int),Local address^file header^xmlformatted version
                            String[] output = serverResponse.Split('^');

                            // As the code reads it: part 0 is a comma-separated list handed to
                            // FilePull, part 1 an int, part 2 the item's XML. For example
                            // "a,b^7^<xml>" gives FilePull(7, ["a","b"], recvFile).
                            StringReader sr = new StringReader(output[2]);
                            XmlTextReader xmlr = new XmlTextReader(sr);
                            result = new AttachmentItem();
                            result.PopulateFromXmlSerializer(xmlr);
                            // Cached before the pull; dropped again below if the read fails, so
                            // the next lookup fetches it anew.
                            files.updateItem(iID, result);


                            //create redirection
                            String recvFile = StaticValues.FileRecvPath + Path.GetFileName(result.TempFileName);
                            // The bytes land under FileRecvPath with the file-name part of the
                            // item's TempFileName.
                            _clientshell.FilePull(int.Parse(output[1]), output[0].Split(','), recvFile);

                            try
                            {
                                // Once the bytes are in memory, TempFileName is cleared, so later
                                // reads use rawFile and not the temp file.
                                result.rawFile = Helper.FileReadAllBytesSafe(recvFile);
                                result.TempFileName = null;
                            }
                            catch (Exception ex)
                            {
                                Log.LogMessage("exam.client.clientfilestore", LogLevel.Error, "Exception reading file ex={0}", ex.ToString());
                                // Dropping the header-only entry makes the next lookup fetch from
                                // the shell again instead of returning an item without bytes.
                                files.removeItem(iID);
                                return null;
                            }

                            //we need to upgrade the file with the null temp file preferences so next time we read it we get the right file
                            files.updateItem(iID, result);
                        }
                    }
                    Log.LogMessage("exam.client.filestore", LogLevel.VerboseMed, "RELEASE lock item getFileById({0})", iID);

                    return result;
                }
                else
                {
                    Log.LogMessage("exam.client.filestore", LogLevel.VerboseMed, "RELEASE lock null getFileById({0})", iID);
                    return null;
                }
            }
        }

        /// <summary>
        /// The setter takes a directory prefix and appends the store name and extension by plain
        /// concatenation, so the value needs its trailing separator.
        /// </summary>
        internal string StorePath{
            get { return _storePath; }
            set { _storePath = value + StaticValues.FileStoreName + ExamConstVariables.taltetraExamFileStoreExt; }
        }

        
        /// <summary>
        /// Does nothing unless stand-alone. The load first fills an empty cache from _storePath,
        /// even when filestoreName names another file, so an empty cache does not overwrite the
        /// saved items.
        /// </summary>
        public void SaveAllResources(String filestoreName)
        {
            if(_StandAlone)
            {
                LoadStandAlone(); 
                SaveNow(filestoreName);
            }
        }
        
        /// <summary>
        /// The backup name inserts "Copy" before the last dot, e.g. "store.dat" becomes
        /// "storeCopy.dat". After a successful save the backup stays in place.
        /// </summary>
        internal void SaveNow(String filestoreName)
        {
            Boolean fileExists = false;
            String backup=null;
            if (File.Exists(filestoreName))
            {
                fileExists = true;
            }
            if (fileExists)
            {
                backup = filestoreName.Substring(0, filestoreName.LastIndexOf(".")) + "Copy" + filestoreName.Substring(filestoreName.LastIndexOf("."));
                Log.LogMessage("exam.client.filestore", LogLevel.Serialize, "Save Resources- backup old saves file={0}", backup);
                File.Copy(filestoreName, backup, true);
            }

            try
            {
                // The keys are copied into one list so the header pass and the payload pass use
                // the same order.
                createBinaryFileFromAttachments(new List<uint>(GetKeys()), filestoreName);
                Log.LogMessage("exam.client.filestore", LogLevel.Serialize, "save as standalone={0}",filestoreName);
                // createBinaryFileFromAttachments logs and swallows its own errors, so a bad write
                // reaches the catch below only when this read-back throws.
                new ClientFileStore(null,false).populateFromBinFileWithExceptions(filestoreName);
                Log.LogMessage("exam.client.filestore", LogLevel.Serialize, "standalone filestore reloaded and is valid={0}",filestoreName);
            }
            catch (Exception ex)
            {
                Log.LogMessage("exam.client.filestore", LogLevel.Serialize, "Exception saving filestore ex={0}", ex.ToString());
                if (fileExists)
                {
                    try
                    {
                        // The backup is deleted only after it has been copied back.
                        File.Copy(backup, filestoreName, true);
                        Log.LogMessage("exam.client.filestore", LogLevel.Serialize, "backup filestore has been restored");
                        File.Delete(backup);
                    }
                    catch (Exception ex2)
                    {
                        Log.LogMessage("exam.client.filestore", LogLevel.Serialize, "exception restoring backup files ex={0}", ex2.ToString());
                    }
                }
                // The cache is emptied after a failed save; in stand-alone mode the next
                // LoadStandAlone rereads the restored file.
                files = new ClientStore<AttachmentItem>();
            }
        }

        /// <summary>
        /// Reads the disk only when the cache is empty, so it is cheap to call before each
        /// operation. A partly filled cache is never merged with the file.
        /// </summary>
        private void LoadStandAlone()
        {
            if (_StandAlone && _storePath!=null)
            {
                if (files == null || files.GetKeys().Length <= 0)
                {
                    PopulateFromBinFile(_storePath);
                }
            }
        }
        
        
        public static object lockObj = new Object();

        /// <summary>
        /// In shell mode, the shell's keys are added as null placeholders, so the list also covers
        /// items not yet fetched.
        /// </summary>
        public UInt32[] GetKeys()
        {
            if (_clientshell != null)
            {
                files.ensureKeys(_clientshell.getFileKeys());
            }
            
            return files.GetKeys();
        }

        /// <summary>
        /// The local filter compares the integer attachment type and skips null placeholders.
        /// </summary>
        public Dictionary<uint, string> GetSummaryXMLOfType(int iType)
        {
            if (_clientshell != null)
                return _clientshell.GetSummaryXMLOfType((AttachmentType)iType);
            Dictionary<uint, string> results = new Dictionary<uint, string>();

            uint[] keys = files.GetKeys();
            for (int i = 0; i < keys.Length; i++)
            {
                uint key = keys[i];
                AttachmentItem attach = files.getByID(key);
                    if (attach != null && (int)attach.AttachType == iType)
                    {
                        results.Add(key, AnswerUtils.generateSummaryXML(attach));
                    }
                
            }

            return results;
        }

        /// <summary>
        /// Layout: a 4-byte count from BitConverter, one zero byte, each item's header in ids
        /// order, then each raw payload in the same order. populateFromBinFileWithExceptions reads
        /// in this order. Errors are logged, not rethrown.
        /// </summary>
        public void createBinaryFileFromAttachments(List<uint> ids, String szFileName)
        {

            try
            {

                if (String.IsNullOrEmpty(szFileName))
                    szFileName = "exam.dat";

                using (FileStream ostrm = new FileStream(szFileName, FileMode.OpenOrCreate, FileAccess.Write))
                {
                    using (BinaryWriter writer = new BinaryWriter(ostrm))
                    {
                        byte[] fileCount = BitConverter.GetBytes(ids.Count);
                        writer.Write(fileCount);
                        // Separator byte; the reader skips it right after the count.
                        writer.Write((byte)0);

                        foreach (uint ID in ids)
                        {
                            Log.LogMessage("exam.client.filestore", LogLevel.Transport, "write out file header client id={0}", ID);

                            // Items come through getFileByID, so in shell mode missing ones are
                            // pulled first. A null result throws and ends in the catch below.
                            AttachmentItem att = getFileByID(ID);
                         
                           writer.Write(att.getHeaderAsByteArray());
                        }
                        writer.Flush();
                        
                        foreach (uint ID in ids)
                        {
                            Log.LogMessage("exam.client.filestore", LogLevel.Transport, "write out file bytearray client id={0}", ID);

                            AttachmentItem att = getFileByID(ID);

                            writer.Write(att.getRawFileAsByteArray());
                        }
                        writer.Flush();
                        writer.Close();
                         
                    }
                }
            }
            catch (Exception ex)
            {
                String output = SerializeHelper.getDelimitedStringFromuintList(ids);
                Log.LogMessage("exam.client.clientfilestore", LogLevel.Error, "exception in createbinaryfilefromattachments ids={1} error={0}",ex, output); 
            }
        }

      
        
        /// <summary>
        /// A relative name keeps only its file name and is looked for under FileRecvPath. A missing
        /// file is ignored and read errors are only logged. The read runs under ClientShell
        /// impersonation, which the finally block undoes.
        /// </summary>
        public void PopulateFromBinFile(String szFileName)
        {
            if (String.IsNullOrEmpty(szFileName))
                szFileName = "exam.dat";

            String fileToLoad=String.Empty;

            if(Path.IsPathRooted(szFileName))
                fileToLoad = szFileName;
            else
                fileToLoad = StaticValues.FileRecvPath + Path.GetFileName(szFileName);


            if (File.Exists(fileToLoad))
            {
                Object wiccontext;
                wiccontext = ClientShell.imperosonateIfneeded();
                try
                {
                    // Items read here are merged into the current cache; entries with the same ID
                    // are overwritten.
                    populateFromBinFileWithExceptions(fileToLoad);
                }
                catch (Exception ex)
                {
                    
                    Log.LogMessage("exam.client.clientfilestore", LogLevel.Error, "Exception reading file to populate from ex={0}", ex.ToString());
                }
                finally
                {
                    ClientShell.unimperosonateIfneeded(wiccontext);
                }
            }
        }

        /// <summary>
        /// Reads everything before it touches the raw data: all headers first, their IDs recorded
        /// in order, then each raw block given to the item at the same position. Exceptions
        /// propagate, and SaveNow depends on that to check a written file.
        /// </summary>
        public void populateFromBinFileWithExceptions(String FilenameToCheck)
        {
 
                List<uint> IDs = new List<uint>();

                using (FileStream fstrm = new FileStream(FilenameToCheck, FileMode.Open, FileAccess.Read))
                {
                    using (BinaryReader reader = new BinaryReader(fstrm))
                    {
                       
                       Byte[] bytes= reader.ReadBytes(4);
                       
                       reader.ReadByte();

                        // The first four bytes hold the item count, matching BitConverter.GetBytes
                        // in the writer.
                        int count=BitConverter.ToInt32(bytes,0);

                        for (int i = 0; i < count; i++)
                        {
                            //read header to get upto shell ID and filenames preview and metadata
                            
                               AttachmentItem item=AttachmentItem.CreateFromHeaderByteArray(reader);

                               IDs.Add(item.GetID());
                               files.updateItem(item.GetID(), item);
                        }
                        
                        //pull raw bytes to file immediately to save creating objects from streams too early when receiving from the network
                        for (int i = 0; i < count; i++)
                        {
                            // Matches payloads to headers by position. If two headers share an ID,
                            // both payloads are read into that one item and the later one is kept.
                            files.getByID(IDs[i]).ReadRawFileFromByteArray(reader);
                        }


                        reader.Close();

                    }
                }

             
        }

        /// <summary>
        /// Locally, images are scaled to 80x60 from their raw bytes and other types use their file
        /// icon. Items with no raw bytes or no icon are skipped, so the list can be shorter than
        /// IDS and its positions need not match.
        /// </summary>
        public List<System.Drawing.Image> GetThumbnails(uint[] IDS)
        {
            if (_clientshell != null)
                return _clientshell.GetThumbnails(new List<uint>(IDS));

            List<System.Drawing.Image> thumbList = new List<System.Drawing.Image>();
            foreach (uint id in IDS)
            {
                AttachmentItem item = getFileByID(id);
                if(item.AttachType==AttachmentType.IMAGE)
                {
                    if (item.rawFile != null)
                    {
                        thumbList.Add(Image.FromStream(new MemoryStream(item.rawFile)).GetThumbnailImage(80, 60, null, System.IntPtr.Zero));
                    }else
                    {
                        Log.LogMessage("exam.client.filestore", LogLevel.Backend, "GetThumbnails - rawfile {0} is null",item.GetID());
                    }
                }else
                {
                    System.Drawing.Icon icon = item.getFileIcon();
                    if(icon!=null)
                        thumbList.Add(icon.ToBitmap());
                }
            }
            return thumbList;
        }
    }
}
