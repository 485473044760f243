using System;
using System.IO;
using System.Net.Sockets;
using System.Text;

namespace FileTransferDll
{
	public delegate void FileSizeDelegate(long fileSize);
	public delegate void BytesProcessedDelegate(long bytesProcessed);
	public delegate void FileProcessedDelegate(long bytesProcessed);


    /// <summary>
    /// This essentially supports reading and writing a file over a network socket
    /// 
    /// Example:
    /// Send End:
    ///    FileStreamer fileStreamer = new FileStreamer(networkStream);
    ///    fileStreamer.SendFile(_strFilePath, "");
    ///
    /// Recv End:
    ///    FileStreamer fileStreamer = new FileStreamer(networkStream);
    ///    fileStreamer.RecvFile(_strDirToSaveTo);
    /// </summary>
    public class FileStreamer
    {
        /// <summary>
        /// Constructor for a new FileStreamer object.  Saves the network socket to
        /// be used for reading, writing files to/from
        /// </summary>
        /// <param name="ns">network stream to be used for sending or recving a file</param>
        public FileStreamer(NetworkStream ns)
        {
            _networkStream = ns;
        }
        
        #region Send
        /// <summary>
        /// Send a file over a network stream.  This assumes that the network stream
        /// is open and ready to be written to.
        /// </summary>
        /// <param name="fileName">The path of the local file to send (i.e. C:\temp\file.txt)</param>
        /// <param name="strFileNameToSaveAs">The name the remote end should save the file as; 
        /// when empty the local file name is used</param>
        public void SendFile(string fileName, string strFileNameToSaveAs)
        {
            _strFileName = fileName;

            try
            {
                _FileStream = new FileStream(_strFileName, FileMode.Open, FileAccess.Read);

                BinaryReader binReader = new BinaryReader(_FileStream);

                FileInfo fi = new FileInfo(_strFileName);

                string strFileName = fi.Name;
                
                // Path.GetFileName keeps only the last segment, so "C:\out\b.txt" is sent as
                // "b.txt".
                if (strFileName != strFileNameToSaveAs && strFileNameToSaveAs!="")
                {
                    strFileNameToSaveAs = Path.GetFileName(strFileNameToSaveAs);
                    strFileName = strFileNameToSaveAs;
                }

                // Header is name, ESC, decimal size, ESC, in UTF-8, followed by the raw bytes:
                // "a.txt" of 1234 bytes sends "a.txt\x1B1234\x1B" then 1234 bytes.
                string strHeader = strFileName;
                strHeader = strHeader + c_EscCharacter;
                long llFileSize = fi.Length;

                strHeader = strHeader + llFileSize.ToString();
                strHeader = strHeader + c_EscCharacter;

                Byte[] bytesHeader = new Byte[_packetSize];

                bytesHeader = Encoding.UTF8.GetBytes(strHeader.ToString().ToCharArray());
                
                _networkStream.Write(bytesHeader, 0, bytesHeader.Length);

                if (_fileSizeDelegate != null)
                {
                    _fileSizeDelegate(llFileSize);
                }

                int iBytesRead = 0;
                Byte[] bytes = new Byte[_packetSize];

                // Leaving on abort still runs finally, which closes both streams; the receiver
                // gets a short file.
                if (this.abort)
                    return;

                long iTotalBytesSinceUpdate = 0;
                while ((iBytesRead = _FileStream.Read(bytes, 0, bytes.Length)) > 0)
                {
                    if (this.abort)
                        return;

                    iTotalBytesSinceUpdate = iTotalBytesSinceUpdate + iBytesRead;
                    // Write data to network
                    _networkStream.Write(bytes, 0, iBytesRead);
                    // Progress is batched: with full 8192-byte reads it fires every 13 chunks
                    // (106496 bytes), since 12 give only 98304.
                    if (iTotalBytesSinceUpdate > 100000)
                    {
                        if (_bytesProcessedDelegate != null)
                        {
                            _bytesProcessedDelegate(iTotalBytesSinceUpdate);
                        }
                        iTotalBytesSinceUpdate = 0;
                    }
                }
                // Flush the remainder so the reported batches sum to the file size.
                if (iTotalBytesSinceUpdate > 0)
                {
                    if (_bytesProcessedDelegate != null)
                    {
                        _bytesProcessedDelegate(iTotalBytesSinceUpdate);
                    }
                    iTotalBytesSinceUpdate = 0;
                }
                // Reports the whole size so Client can take this file back out of its totals.
                if (_fileProcessedDelegate != null )
                {
                    _fileProcessedDelegate(llFileSize);
                }
                _FileStream.Close();
            }
            finally
            {
                // Closing the network stream here means a stream carries one file.
                if (_FileStream != null)
                    _FileStream.Close();
                if (_networkStream != null)
                    _networkStream.Close();
            }
        }
        #endregion
        
        #region Recv
        /// <summary>
        /// This recevies a file over a network stream, and saves it to a local directory
        /// </summary>
        /// <param name="directory">The local directory you wish to save the file to</param>
        /// <returns>The actual file path to the file that was saved, or null when aborted</returns>
        public string RecvFile(string directory)
        {
            _strDirectory = directory;
            try
            {
                bool bFound = false;
                int iHeaderBytes = 0;

                Byte[] bytes = new Byte[_packetSize];
                long iTotalBytesSinceUpdate = 0;

                // The header's size is not used to stop; the file ends when Read returns 0, that
                // is when the sender closes.
                while (true)
                {
                    if (this.abort)
                        return null;
                    int iBytesProcessed = 0;

                    // Read may return fewer bytes than asked; 0 means the peer closed.
                    int i = _networkStream.Read(bytes, iHeaderBytes, bytes.Length - iHeaderBytes);
                    int iBytesRecvd = iHeaderBytes + i;
                    if (i <= 0)
                    {
                        // we're done reading
                        break;
                    }
                    // The header is parsed once both ESCs have arrived; bytes after the second ESC in
                    // that read are file data.
                    if (bFound == false )
                    {
                        int iEscCount = 0;
                        for (int j = 0; j < iBytesRecvd; j++)
                        {
                            if (bytes[j] == 0x1b)
                                iEscCount++;
                        }
                        if (iEscCount < 2 && iBytesRecvd < bytes.Length)
                        {
                            iHeaderBytes = iBytesRecvd;
                            continue;
                        }
                        iHeaderBytes = 0;
                        bFound = GetFileDetails(bytes, iBytesRecvd, ref iBytesProcessed);
                    }

                    int iBytesMinusTheHeader = iBytesRecvd - iBytesProcessed;
                            
                     _FileStream.Write(bytes, iBytesProcessed, iBytesMinusTheHeader);
                    iTotalBytesSinceUpdate = iTotalBytesSinceUpdate + iBytesMinusTheHeader;

                    if (iTotalBytesSinceUpdate > 100000)
                    {
                        if (_bytesProcessedDelegate != null)
                        {
                            _bytesProcessedDelegate(iTotalBytesSinceUpdate);
                        }
                        iTotalBytesSinceUpdate = 0;
                    }
                }
                if (iTotalBytesSinceUpdate > 0)
                {
                    if (_bytesProcessedDelegate != null)
                    {
                        _bytesProcessedDelegate(iTotalBytesSinceUpdate);
                    }
                    iTotalBytesSinceUpdate = 0;
                }
            }
            finally
            {
                if (_FileStream != null)
                    _FileStream.Close();
                if (_networkStream != null)
                    _networkStream.Close();
            }
		    // Joined without a separator, so directory must end with one: "C:\in\" + "a.txt".
		    return (_strDirectory + _strFileName);
        }        
        #endregion

        #region GetFile
        /// <summary>
        /// This is what gets the file name from the stream
        /// </summary>
        /// <param name="bytes">The complete byte array thats coming off the network stream</param>
        /// <param name="iBytesRecvd">the number of bytes contained in bytes</param>
        /// <param name="iBytesProcessed">out item - the number of bytes we processed while scanning for the file name</param>
        /// <returns>true is we found a file name or a file size in the stream</returns>
        private bool GetFileDetails(Byte[] bytes, int iBytesRecvd, ref int iBytesProcessed)
        {
            bool bFound = false;
            // 1st: get filename
            iBytesProcessed = 0;

            for (int i = 0; i < iBytesRecvd; i++)
            {
                if (bytes[i] == 0x1b)
                {
                    break;
                }
			    iBytesProcessed++;
            }

            Byte[] bytesFileName = new Byte[iBytesProcessed];
            for (int i = 0; i < iBytesProcessed; i++)
            {
                bytesFileName[i] = bytes[i];
            }

            // Only the last path segment is kept, so "sub\a.txt" is saved as "a.txt" directly in
            // _strDirectory.
            _strFileName = Path.GetFileName(Encoding.UTF8.GetString(bytesFileName));
			if (_strFileName.Length > 0)
			{
				bFound = true;
			}
			if (bFound)
			{
				if (!Directory.Exists(_strDirectory))
				{
					Directory.CreateDirectory(_strDirectory);
				}

                // FileMode.Create overwrites an existing file of the same name.
                _FileStream = new FileStream(_strDirectory + _strFileName, FileMode.Create, FileAccess.Write, FileShare.ReadWrite);
			}
            // Skip the ESC that ended the name.
            iBytesProcessed= iBytesProcessed+ 1; // we didnt skip past the 0x1b

            // 2nd: get file size
            int iFileSizeStart = iBytesProcessed;
            bool bFileSizeFound = false;

            for (int i =iBytesProcessed; i < iBytesRecvd; i++)
            {
                if (bytes[i] == 0x1b)
                {
                    bFileSizeFound = true;
                    break;
                }
                iBytesProcessed++;
            }

            Byte[] bytesFileSize = new Byte[iBytesProcessed - iFileSizeStart];
            for (int i = 0; i < iBytesProcessed- iFileSizeStart; i++)
            {
                bytesFileSize[i] = bytes[i+ iFileSizeStart];
            }

            _strFileSize = Encoding.UTF8.GetString(bytesFileSize);

            if (bFileSizeFound)
			{
                // Non-digit size text makes Convert.ToInt64 throw FormatException; the size only
                // goes to the size delegate.
                _iFileSize = Convert.ToInt64(_strFileSize);
                if (_fileSizeDelegate != null)
                {
                    _fileSizeDelegate(_iFileSize);
                }
			}
			// Skip the closing ESC. For "a.txt\x1B1234\x1B" the name is bytes 0-4, the size bytes
			// 6-9, and file data starts at index 11.
			iBytesProcessed = iBytesProcessed + 1;

            // A name alone is enough to report the header found; the size is optional.
            if (bFound)
            {
                return true;
            }

            return bFileSizeFound;
        }

        private bool GetFileNameFromStream(Byte[] bytes, int iBytesRecvd, ref int iBytesProcessed)
        {
            bool bFound = false;
            // 1st: get filename
            iBytesProcessed = 0;

            for (int i = 0; i < iBytesRecvd; i++)
            {
                if (bytes[i] == 0x1b)
                {
                    bFound = true;
                    break;
                }
                iBytesProcessed++;
            }

            Byte[] bytesFileName = new Byte[iBytesProcessed];
            for (int i = 0; i < iBytesProcessed; i++)
            {
                bytesFileName[i] = bytes[i];
            }
            _strFileName = Path.GetFileName(Encoding.UTF8.GetString(bytesFileName));
            if (_strFileName.Length > 0)
            {
                bFound = true;
            }
            if (bFound)
            {
                if (!Directory.Exists(_strDirectory))
                {
                    Directory.CreateDirectory(_strDirectory);
                }
                _FileStream = new FileStream(_strDirectory + _strFileName, FileMode.Create, FileAccess.Write, FileShare.ReadWrite);
            }

            return bFound;
        }

        private bool GetFileSizeFromStream(Byte[] bytes, int iBytesRecvd, ref int iBytesProcessed)
        {
            bool bFound = false;
            // get file size
            for (int i =iBytesProcessed; i < iBytesRecvd; i++)
            {
                iBytesProcessed++;
                if (bytes[i] == 0x1b)
                {
                    bFound = true;
                    break;
                }
                _strFileSize = _strFileSize + (char)bytes[i];
            }

            if (bFound)
            {
                _iFileSize = Convert.ToInt64(_strFileSize);
                if (_fileSizeDelegate != null)
                {
                    _fileSizeDelegate(_iFileSize);
                }
            }
            return bFound;
        }
        #endregion

        #region Vars/Props
        private const string c_EscCharacter = "\u001B";

        private FileStream _FileStream;
        private string _strDirectory;
        private string _strFileName;
        private string _strFileSize;

        /// <summary>
        /// Chunk size for both file and network reads and writes.
        /// </summary>
        private int _packetSize = 8192;

        private long _iFileSize;
        private NetworkStream _networkStream;

        private FileSizeDelegate _fileSizeDelegate;
        private BytesProcessedDelegate _bytesProcessedDelegate;
		private FileProcessedDelegate _fileProcessedDelegate;

        /// <summary>
        /// Volatile so a flag set from another thread is seen; it is checked once per chunk.
        /// </summary>
        public volatile bool abort = false;

        /// <summary>
        /// Setters add with +=; assigning never replaces an earlier handler.
        /// </summary>
        public FileSizeDelegate TheFileSizeDelegate
        {
            get { return _fileSizeDelegate; }
            set { _fileSizeDelegate += value; }
        }
        public BytesProcessedDelegate TheBytesProcessedDelegate
        {
            get { return _bytesProcessedDelegate; }
            set { _bytesProcessedDelegate += value; }
        }
        public FileProcessedDelegate TheFileProcessedDelegate
        {
            get{ return _fileProcessedDelegate; }
            set { _fileProcessedDelegate += value; }
        }
        public System.Net.Sockets.NetworkStream TheNetworkStream
        {
            get { return _networkStream; }
            set { _networkStream = value; }
        }
        #endregion
    }
}
