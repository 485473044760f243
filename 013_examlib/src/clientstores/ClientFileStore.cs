using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using examdata;
using examdata.client.examProperties;
using stores;
using utils;
using System.IO;
using ClientExam;
using examdata.client.examProperties.answers;

namespace clientstores
{
	/// <summary>
	/// Keeps exam attachments either in a local ClientStore that is written to a binary file
	/// (stand-alone) or by forwarding each call to the ClientShell connection. Which path a method
	/// takes depends on whether _clientshell is null, and saving also needs _StandAlone.
	/// </summary>
	public class ClientFileStore : IFileStore
	{
		public const string XML_ClassTag = "FILESTORE";
		public const string XML_FileTag = "File";
		public const string XML_FileIDTag = "FileID";

		public static object lockObj = new object();

		private ClientStore<AttachmentItem> files;
		private ClientShell _clientshell;
		private bool _StandAlone;
		private object oLockMe= new object();

		private string _storePath = StaticValues.StandAloneMassStoreDir + StaticValues.FileStoreName +
									ExamConstVariables.taltetraExamFileStoreExt;

		internal ClientFileStore(ClientShell clientShell, bool StandAlone)
		{
			_clientshell = clientShell;
			_StandAlone = StandAlone;
			files = new ClientStore<AttachmentItem>();
		}


		#region add file methods
		public AttachmentItem addFile(AttachmentItem item)
		{
			Log.LogMessage(ExamLogEntities.LogEntity_client_FileStore, LogLevel.FUNCTIONCALLS, "ClientFileStore.addFile");
			if (_clientshell == null)
			{
				LoadStandAlone();
				uint[] ukeys = files.GetKeys();
				// Uses the last key in enumeration order plus one: keys 0,1,2 give 3, and an empty
				// store gives 0.
				uint nextid = (ukeys.Length > 0) ? ukeys[ukeys.Length - 1] + 1 : 0;
				item.SetID(nextid);
				files.updateItem(nextid, item);

				// SaveAllResources writes only when _StandAlone is set; otherwise the item stays
				// in memory.
				SaveAllResources(_storePath);

				return item;
			}
			AttachmentItem res = _clientshell.AddFile(item);
			return res;
		}

		/// <summary>
		/// Call this function if a file has been downloaded successfully from a remote host and
		/// should no longer be kept in the remote clients transfer folder.
		/// </summary>
		public void CancelAddFile()
		{
			Log.LogMessage(ExamLogEntities.LogEntity_client_FileStore, LogLevel.FUNCTIONCALLS, "ClientFileStore.canceladdfile");
			if (_clientshell != null)
			{
				_clientshell.CancelAddFile();
			}
		}


		#endregion
		#region remove file method
		public Boolean removeFile(uint id)
		{
			if (id != UInt32.MaxValue && _clientshell != null)
			{
				Boolean fileRemoved = false;
				// The local entry is dropped only when the shell replies with text that parses as
				// true. Local mode never removes and returns false.
				if (Boolean.TryParse(_clientshell.removeFileById(id), out fileRemoved))
				{
					if (fileRemoved == true)
					{
						files.removeItem(id);
						return true;
					}
				}

				return false;
			}
			return false;
		}
		#endregion
		/// <summary>
		/// update selected file.
		/// </summary>
		/// <param name="iID">fileid</param>
		/// <param name="attachmentItem">new AttachmentItem</param>
		public void updateFile(UInt32 iID, AttachmentItem attachmentItem)
		{
			//log message
			Log.LogMessage(ExamLogEntities.LogEntity_client_FileStore, LogLevel.FUNCTIONCALLS, "ClientFileStore.updateFile id={0} raw={1}", 
				iID,
				attachmentItem.rawFile==null ? null : attachmentItem.rawFile.Length.ToString());

			if (iID != UInt32.MaxValue)
			{
				LoadStandAlone();
				// The local copy is updated first, then either forwarded to the shell or the whole
				// store file is rewritten.
				files.updateItem(iID, attachmentItem);
				if (_clientshell != null)
				{
					_clientshell.updateFile(iID, attachmentItem);
				}
				else SaveAllResources(StorePath);
			}
		}
		/// <summary>
		/// Get File from internal store 
		/// </summary>
		/// <param name="iID">iID - ID of the file, also known as fileid</param>
		/// <returns></returns>
		public AttachmentItem getFileByID(UInt32 iID)
		{
			Log.LogMessage(ExamLogEntities.LogEntity_client_FileStore, LogLevel.FUNCTIONCALLS, "get lock getFileById({0}) stack={1}",iID,System.Environment.StackTrace);
			// Serializes lookups on this instance, so only one server fetch and file pull runs at
			// a time.
			lock (oLockMe)
			{
				Log.LogMessage(ExamLogEntities.LogEntity_client_FileStore, LogLevel.FUNCTIONCALLS, "GOT lock getFileById({0})", iID);

				if (iID != UInt32.MaxValue)
				{
					if (_clientshell == null)
					{
						LoadStandAlone();
					}
					AttachmentItem tempAttachmentItem = files.getByID(iID);
					Log.LogMessage(ExamLogEntities.LogEntity_client_FileStore, LogLevel.FUNCTIONCALLS, "getFile({0})={1}", iID, tempAttachmentItem == null ? null : tempAttachmentItem.FileName);
					//what if value is null, then attempt to retrieve the server side version.
					if (tempAttachmentItem == null && _clientshell != null)
					{
						Log.LogMessage(ExamLogEntities.LogEntity_client_FileStore, LogLevel.INITONLYERROR, "getFileFromServer({0})", iID);
						string filePull = _clientshell.getFileById(iID);
						if (string.IsNullOrEmpty(filePull))
						{
							Log.LogMessage(ExamLogEntities.LogEntity_client_FileStore, LogLevel.INITONLYERROR, "getFileFromServer({0}) responce={1}", iID, null);
						}
						else
						{
							Log.LogMessage(ExamLogEntities.LogEntity_client_FileStore, LogLevel.INITONLYERROR, "getFileFromServer({0}) responce={1}{2}", 
								iID, filePull.Substring(0, 20), filePull.Substring(filePull.Length-20, 19));

							// in this case the first text in the message will be the 
							// destination path and the rest of it will be the client file used to
							// create the AttachmentItem
							string[] ret = filePull.Split(new char[] { '^' });
							StringReader stringReader = new StringReader(ret[2]);
							XmlTextReader xmlReader = new XmlTextReader(stringReader);

							tempAttachmentItem = new AttachmentItem();
							tempAttachmentItem.PopulateFromXmlSerializer(xmlReader);
							// we don't want to update the attachment item with the rubbish in the attachment, as the attachment data
							// is returned by the file transfer.
							files.updateItem(iID, tempAttachmentItem);

							//File pull.
							//get the external client to give us the file using the details sent to us by the client request.

							if (!IsInsideFolder(StaticValues.FileRecvPath, StaticValues.FileRecvPath + tempAttachmentItem.TempFileName))
							{
								Log.LogMessage(ExamLogEntities.LogEntity_clientFileStore, LogLevel.ERROR, "Temp file name outside receive folder name={0}", tempAttachmentItem.TempFileName);
								files.removeItem(iID);
								return null;
							}

							_clientshell.FilePull(Int32.Parse( ret[1]), ret[0].Split(new char[]{','}), StaticValues.FileRecvPath + tempAttachmentItem.TempFileName);
							try
							{
								tempAttachmentItem.rawFile = Helper.FileReadAllBytesSafe(StaticValues.FileRecvPath + tempAttachmentItem.TempFileName);
								tempAttachmentItem.TempFileName = null;
							}
							catch (Exception e)
							{
								Log.LogMessage(ExamLogEntities.LogEntity_clientFileStore, LogLevel.ERROR, "Exception reading file ex={0}", e.ToString());
								files.removeItem(iID);
								return null;
							}
							//update it in local store.
							files.updateItem(iID, tempAttachmentItem);
						}
					}
					Log.LogMessage(ExamLogEntities.LogEntity_client_FileStore, LogLevel.FUNCTIONCALLS, "RELEASE lock item getFileById({0})", iID);
					return tempAttachmentItem;
				}
				else
				{
					Log.LogMessage(ExamLogEntities.LogEntity_client_FileStore, LogLevel.FUNCTIONCALLS, "RELEASE lock null getFileById({0})", iID);
					return null;
				}
			}
		}

		private static bool IsInsideFolder(string baseFolder, string path)
		{
			try
			{
				// An empty base means the current directory. Both paths are made absolute and
				// compared by case-insensitive prefix. Any exception from GetFullPath, such as bad
				// path characters, counts as outside.
				string baseFull = Path.GetFullPath(String.IsNullOrEmpty(baseFolder) ? "." + Path.DirectorySeparatorChar : baseFolder);
				string full = Path.GetFullPath(path);
				return full.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase);
			}
			catch (Exception)
			{
				return false;
			}
		}

		internal string StorePath
		{
			get { return _storePath; }
			// Callers pass only the directory; the store name and extension are appended here.
			set { _storePath = value + StaticValues.FileStoreName + ExamConstVariables.taltetraExamFileStoreExt; }
		}
		/// <summary>
		/// method that is called when saving locally.
		/// </summary>
		/// <param name="filestoreName"></param>
		public void SaveAllResources(String filestoreName)
		{
			if (_StandAlone)
			{
				LoadStandAlone();
				SaveNow(filestoreName);
			}
		}

		/// <summary>
		/// just save the local file - this has been separated to help with the debug process.
		/// </summary>
		/// <param name="filestoreName"></param>
		internal void SaveNow(string filestoreName)
		{
			//first copy the accepted file into a backup file..
			bool bSavedSuccessfully = false;

			// This flag only means an earlier file exists to back up.
			if (File.Exists(filestoreName))
			{
				bSavedSuccessfully = true;
			}
			//backup the file if it exists....
			string backupFile = null;
			if (bSavedSuccessfully)
			{
				// A dot is inserted before: "Copy" goes before the last dot, e.g. "files.fst"
				// becomes "filesCopy.fst". The backup is kept after a successful save and deleted
				// only after it has been restored.
				backupFile = filestoreName.Substring(0, filestoreName.LastIndexOf(".")) + "Copy" + filestoreName.Substring(filestoreName.LastIndexOf("."));
				Log.LogMessage(ExamLogEntities.LogEntity_client_FileStore, LogLevel.FUNCTIONFAILURE, "Save Resources- backup old saves file={0}", backupFile);
				File.Copy(filestoreName, backupFile, true);
			}

			try
			{
				//saves the items to the binary store
				List<uint> lstIDs = new List<uint>(GetKeys());
				createBinaryFileFromAttachments(lstIDs, filestoreName);
				Log.LogMessage(ExamLogEntities.LogEntity_client_FileStore, LogLevel.FUNCTIONFAILURE, "save as standalone={0}", filestoreName);
				//now reload from the file to check that it's actually readable
				ClientFileStore testStore = new ClientFileStore(null, false);
				testStore.populateFromBinFileWithExceptions(filestoreName);
				Log.LogMessage(ExamLogEntities.LogEntity_client_FileStore, LogLevel.FUNCTIONFAILURE, "standalone filestore reloaded and is valid={0}", filestoreName);
			}
			catch (Exception ex)
			{
				Log.LogMessage(ExamLogEntities.LogEntity_client_FileStore, LogLevel.FUNCTIONFAILURE, "Exception saving filestore ex={0}", ex.ToString());
				//then restore the backup....

				if (bSavedSuccessfully) 
				{
					// if we can't save it then restore it and delete our backup copy...
					try
					{
						File.Copy(backupFile, filestoreName, true);
						Log.LogMessage(ExamLogEntities.LogEntity_client_FileStore, LogLevel.FUNCTIONFAILURE, "backup filestore has been restored");
						File.Delete(backupFile);
					}
					catch (Exception e1)
					{
						Log.LogMessage(ExamLogEntities.LogEntity_client_FileStore, LogLevel.FUNCTIONFAILURE, "exception restoring backup files ex={0}", e1.ToString());
					}
				}

				// Dropping the in-memory items and reloading rebuilds the store
				// from the file on disk, which is the restored backup when one existed.
				files = new ClientStore<AttachmentItem>();
				PopulateFromBinFile(filestoreName);
			}
		}

		private void LoadStandAlone()
		{
			if (_StandAlone && _storePath != null)
			{
				// Reloads only when the store is null or empty, so an empty store rereads the file
				// on every call.
				if (files == null || files.GetKeys().Length <= 0)
				{
					if (files == null) files = new ClientStore<AttachmentItem>();
					PopulateFromBinFile(_storePath);
				}
			}
		}

		#region interface implementations
		public uint[] GetKeys()
		{
			if (_clientshell != null)
			{
				// Adds server ids that are missing locally as default (null) entries. It never
				// removes local ids.
				files.ensureKeys(_clientshell.getFileKeys());
			}

			return files.GetKeys();
		}
		#endregion




		public Dictionary<uint, String> GetSummaryXMLOfType(int iType)
		{
		    if (_clientshell != null)
		    {
		        return _clientshell.GetSummaryXMLOfType((AttachmentType) iType);
		    }
		    else
		    {
		        Dictionary<uint, string> res = new Dictionary<uint, string>();
		            foreach (var id in  files.GetKeys())
		            {
		                AttachmentItem ai = files.getByID(id);
                        // Null placeholders left by GetKeys are skipped.
                        if (ai!=null && (int)ai.AttachType == iType)
		                {

                            res.Add(id, AnswerUtils.generateSummaryXML(ai));

		                }
                            
		        }
		        return res;
		    }
		}




		/// <summary>
		/// File layout: a 4-byte item count from BitConverter, one 0 delimiter byte, then every
		/// header in list order, then every raw payload in the same order. For two files that is
		/// count, 0, header0, header1, raw0, raw1. populateFromBinFileWithExceptions depends on
		/// this exact order.
		/// </summary>
		public void createBinaryFileFromAttachments(List<uint> ids, string szFileName)
		{
			try
			{
				//szFileName - the filename used to save the binary file to
				//ids - the ids used to pull the attachments that will be saved to the binary file
				if (String.IsNullOrEmpty(szFileName))
				{
					// Here a relative name resolves against the current directory, while
					// PopulateFromBinFile looks for a relative name under FileRecvPath.
					szFileName = "exam.dat";
				}

				using (FileStream fileStreamOut = new FileStream(szFileName, FileMode.OpenOrCreate, FileAccess.Write))
				using (BinaryWriter binWriter = new BinaryWriter(fileStreamOut))
				{
					UnicodeEncoding unicodeEnc = new UnicodeEncoding();
					byte[] numfiles_int = BitConverter.GetBytes(ids.Count);
					binWriter.Write(numfiles_int);
					binWriter.Write((byte)0);	//delimiter

					{
						//loop to save out the headers first - this should make the size of the exam unaffected by the binaryfiles size.
						foreach (uint id in ids)
						{
							Log.LogMessage(ExamLogEntities.LogEntity_client_FileStore, LogLevel.FUNCTIONCALLSHI, "write out file header client id={0}",id);

							AttachmentItem AItem = getFileByID(id);
							byte[] rawheader = AItem.getHeaderAsByteArray();
							binWriter.Write(rawheader);
						}

						//inneficient, but will do for the moment.
						binWriter.Flush();
						foreach (uint id in ids)
						{
							Log.LogMessage(ExamLogEntities.LogEntity_client_FileStore, LogLevel.FUNCTIONCALLSHI, "write out file bytearray client id={0}", id);
							AttachmentItem thisEI = getFileByID(id);
							byte[] rawBytearray = thisEI.getRawFileAsByteArray();
							binWriter.Write(rawBytearray);
						}
						binWriter.Flush();
						binWriter.Close();
					}
				}
			}
			catch (Exception e)
			{
				String szIDs = SerializeHelper.getDelimitedStringFromuintList(ids);

				Log.LogMessage(ExamLogEntities.LogEntity_clientFileStore, LogLevel.ERROR, "exception in createbinaryfilefromattachments ids={1} error={0}",e,szIDs);
			}
		}

		public void PopulateFromBinFile(string szFileName)
		{
			//hmmm in this case the filestore class will hold a persistent reference to the files array - hopefully
			if (String.IsNullOrEmpty(szFileName))
			{
				szFileName = "exam.dat";
			}
			String FilenameToCheck = String.Empty;
			if (Path.IsPathRooted(szFileName))
			{
				FilenameToCheck = szFileName;
			}
			else
			{
				// Relative names are cut to the bare file name and looked up under FileRecvPath.
				FilenameToCheck = StaticValues.FileRecvPath + Path.GetFileName(szFileName);
			}

			if (File.Exists(FilenameToCheck))
			{
				// Impersonation is undone in finally, even when the read throws.
				var impersonationSetState = ClientShell.imperosonateIfneeded();
				try
				{
					populateFromBinFileWithExceptions(FilenameToCheck);
				}
				catch (Exception e)
				{
					// Read errors are only logged; items already read before the failure stay in
					// the store.
					Log.LogMessage(ExamLogEntities.LogEntity_clientFileStore, LogLevel.ERROR,
						"Exception reading file to populate from ex={0}", e.ToString());
				}
				finally
				{
					ClientShell.unimperosonateIfneeded(impersonationSetState);
				}
			}
		}

		public void populateFromBinFileWithExceptions(string FilenameToCheck)
		{
			List<uint> ids = new List<uint>();
			using (FileStream fileStreamIn = new FileStream(FilenameToCheck, FileMode.Open, FileAccess.Read))
			{
				using (BinaryReader binReader = new BinaryReader(fileStreamIn))
				{
					byte[] longbytes = binReader.ReadBytes(4);
					binReader.ReadByte(); //delimiting byte.
					Int32 numofit = BitConverter.ToInt32(longbytes, 0);
					UnicodeEncoding unicodeEnc = new UnicodeEncoding();

					{
						for (int i = 0; i < numofit; i++)
						{
							AttachmentItem item = AttachmentItem.CreateFromHeaderByteArray(binReader);
							
							ids.Add(item.GetID());
							files.updateItem(item.GetID(), item);
						}

						uint[] actualids = files.GetKeys();
						// Payloads are matched to headers through the ids list in read order, not
						// through dictionary key order.
						for (int i = 0; i < numofit; i++)
						{
							files.getByID(ids[i]).ReadRawFileFromByteArray(binReader);
						}

						binReader.Close();
					}
				}
			}
		}

		public List<System.Drawing.Image> GetThumbnails(uint[] IDS)
		{
			if (_clientshell != null)
			{
				return _clientshell.GetThumbnails(new List<uint>(IDS));

			}
			else
			{
				List<System.Drawing.Image> res = new List<System.Drawing.Image>();
				foreach (uint id in IDS)
				{
					AttachmentItem ai = getFileByID(id);
					if (ai.AttachType == AttachmentType.Image)
					{
						if (ai.rawFile != null)
						{
							// Images become 80x60 thumbnails. Images without bytes are skipped and
							// non-images add an icon only when one exists, so the result can be
							// shorter than IDS and positions may not line up.
							res.Add(System.Drawing.Image.FromStream(new MemoryStream(ai.rawFile)).GetThumbnailImage(80, 60, null, IntPtr.Zero));
						}
						else
						{ 
							Log.LogMessage(ExamLogEntities.LogEntity_client_FileStore, LogLevel.INITONLYERROR, "GetThumbnails - rawfile {0} is null",ai.GetID());
						}
					}
					else
					{
						System.Drawing.Icon temp = ai.getFileIcon();
						if(temp != null) res.Add(temp.ToBitmap());
					}
				}
				return res;
			}
		}

	}
}
