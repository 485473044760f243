/*
 * Connects to a TCP endpoint and runs file transfers over that one connection through
 * FileStreamer. It reports status text, byte progress, finished files and exceptions through
 * delegates the caller supplies. Connect opens the socket and starts a background thread that
 * waits to receive a file into RecvFolder. Send starts another background thread that sends
 * FileName, so RemoteIP, RemotePort and FileName or RecvFolder must be set before those calls.
 * Both threads update the same running byte totals through the three FileStreamer callbacks. The
 * exception handler is static and shared by every instance.
 */
using System;
using System.IO;
using System.Net.Sockets;
using System.Threading;
using FileTransferDll;

namespace FileTransferClient
{
	/// <summary>
	/// Receives the file path: the saved path after a receive, the local path after a send.
	/// </summary>
	public delegate void FileCompleteDelegate(string strFileName);
	public delegate void StatusDelegate(string strStatus);
	/// <summary>
	/// The first argument is the running processed count and the second the running expected total,
	/// both kept across transfers.
	/// </summary>
	public delegate void ProgressDelegate(long iBytesProcessed, long iBytesTotal);

	public class Client
	{
		public Client()
		{

		}
		
		public void SetExceptionHandlerDelegate(ExceptionHandlerDelegate del)
		{
			// Sets the one static handler, so a later call from any instance replaces it for all.
			_ExceptionHandlerDelegate = del;
		}

		public static ExceptionHandlerDelegate GetExceptionHandlerDelegate()
		{
			return _ExceptionHandlerDelegate;
		}

		public bool IsConnected
		{
			get
			{
				if (_tcpClient == null)
					return false;
				// Reflects the socket's state as of its last operation, so a dropped peer may
				// still read as connected until a read or write fails.
				return _tcpClient.Connected;
			}
		}

		public string RemoteIP
		{
			get
			{
				return _strRemoteIP;
			}
			set
			{
				_strRemoteIP = value;
			}
		}

		public int RemotePort
		{
			get
			{
				return _iRemotePort;
			}
			
			set
			{
				_iRemotePort = value;
			}
		}

		public FileCompleteDelegate TheFileCompleteDelegate
		{
			get
			{
				return _filecomplete;
			}
			
			set
			{
				// Assigning adds a handler with += rather than replacing, so setting it twice
				// makes both run; the other two delegate properties behave the same.
				_filecomplete += value;
			}
		}

		public StatusDelegate TheStatusDelegate
		{
			get
			{
				return _statusDelegate;
			}
			
			set
			{
				_statusDelegate += value;
			}
		}

		public ProgressDelegate TheProgressDelegate
		{
			get
			{
				return _progressDelegate;
			}
			
			set
			{
				_progressDelegate += value;
			}
		}

		public string FileName
		{
			get
			{
				return _strFileName;
			}
			set
			{
				_strFileName = value;
			}
		}

		public string FileNameForServer
		{
			get
			{
				return _strFileNameForServer;
			}
			set
			{
				_strFileNameForServer = value;
			}
		}

		public string RecvFolder
		{
			get
			{
				return _RecvFolder;
			}
			
			set
			{
				_RecvFolder = value;
			}
		}

		public void Disconnect()
		{
			try
			{
				if (_tcpClient != null)
					_tcpClient.Close();
			}
			catch (Exception e)
			{
				if (_ExceptionHandlerDelegate != null)
				{
					_ExceptionHandlerDelegate(e);
				}
			}
		}

		public void Connect()
		{
			// A new TcpClient is made on every call, and Disconnect and Cleanup act only on the
			// latest one.
			_tcpClient = new TcpClient();
			try
			{
				_tcpClient.Connect(_strRemoteIP, _iRemotePort);
				
				if (_statusDelegate != null)
				{
					_statusDelegate("Successfully connected to server\r\n");
				}

				// The receive thread starts right after connecting, so each connection listens for
				// an incoming file; as a background thread it does not keep the process alive.
				_thrRecv = new Thread(new ThreadStart(Recv));
                _thrRecv.IsBackground = true;
				_thrRecv.Start();
			}
			catch (Exception e)
			{
				if (_statusDelegate != null)
				{
					_statusDelegate(e.Message + "\r\n");
				}
				if (_ExceptionHandlerDelegate != null)
				{
					_ExceptionHandlerDelegate(e);
				}
			}
		}

		/// <summary>
		/// Turns FileStreamer's per-batch byte counts into a running total. For a 250000-byte send
		/// read in 8192-byte chunks, batches go out once they pass 100000, giving 106496/250000,
		/// 212992/250000 and then 250000/250000.
		/// </summary>
		private void StreamProgressHandler(long bytesProcessed)
		{
			try
			{
				_iProgressBytesProcessed = _iProgressBytesProcessed + bytesProcessed;
				if (_progressDelegate != null)
				{
					_progressDelegate(_iProgressBytesProcessed, _iProgressBytesTotal);
				}		
			}
			catch (Exception e)
			{
				if (_ExceptionHandlerDelegate != null)
				{
					_ExceptionHandlerDelegate(e);
				}
			}
		}

		
		private void TotalFileSizeHandler(long iSize)
		{
			_iProgressBytesTotal = _iProgressBytesTotal + iSize;
		}

		/// <summary>
		/// Subtracts the finished file's size from both totals, so after the 250000-byte send both
		/// return to 0. Only SendFile raises this callback; RecvFile never calls it.
		/// </summary>
		private void FileProcessedHandler(long iSize)
		{
			_iProgressBytesTotal = _iProgressBytesTotal - iSize;
			_iProgressBytesProcessed = _iProgressBytesProcessed - iSize;
		}


        public void Recv()
		{
			NetworkStream networkStream = null;
			FileStreamer fileStreamer = null;
			try
			{
				networkStream = _tcpClient.GetStream();			
				fileStreamer = new FileTransferDll.FileStreamer(networkStream);		
				fileStreamer.TheFileSizeDelegate += new FileSizeDelegate(TotalFileSizeHandler);
				fileStreamer.TheBytesProcessedDelegate += new BytesProcessedDelegate(StreamProgressHandler);
				fileStreamer.TheFileProcessedDelegate = new FileProcessedDelegate(FileProcessedHandler);

			}
			catch (Exception e)
			{
				if (_statusDelegate != null)
				{
					_statusDelegate(e.Message + "\r\n");
				}
				if (_ExceptionHandlerDelegate != null)
				{
					_ExceptionHandlerDelegate(e);
				}
				return;
			}

			// Stops here when the stream could not be obtained.
			if (networkStream == null) return;
			try
			{
				// Blocks until the peer ends the stream, then returns the directory joined to the
				// received name, or null when aborted. An IOException from the read, as
				// NetworkStream raises when the socket is closed or fails, ends the thread without
				// any report.
				string strFileName = fileStreamer.RecvFile(_RecvFolder);
				if (_statusDelegate != null)
				{
					_statusDelegate(_strFileName + "\r\nrecv complete\r\n");
				}
				if (_filecomplete != null)
				{
					_filecomplete(strFileName);
				}
			}
			catch (IOException)
			{

			}
			catch (Exception e)
			{
				if (_statusDelegate != null)
				{
					_statusDelegate(e.Message + "\r\n");
				}
				if (_ExceptionHandlerDelegate != null)
				{
					_ExceptionHandlerDelegate(e);
				}
			}
		}

		private void SendThread(object param)
		{
			try
			{
				// The stream arrives as the thread's object parameter from Send, so this cast must
				// match what Send passes.
				NetworkStream networkStream = (NetworkStream)param;
				FileStreamer fileStreamer = new FileStreamer(networkStream);
				fileStreamer.TheFileSizeDelegate += new FileSizeDelegate(TotalFileSizeHandler);
				fileStreamer.TheBytesProcessedDelegate += new BytesProcessedDelegate(StreamProgressHandler);
				fileStreamer.TheFileProcessedDelegate = new FileProcessedDelegate(FileProcessedHandler);

				// SendFile closes the network stream in its finally block, both on success and on
				// failure. An empty FileNameForServer makes it announce the local file name
				// instead.
				fileStreamer.SendFile(_strFileName, _strFileNameForServer);
				if (_statusDelegate != null)
				{
					_statusDelegate(_strFileName + "\r\nsend complete\r\n");
				}
				if (_filecomplete != null)
				{
					_filecomplete(_strFileName);
				}
			}
			catch (Exception e)
			{
				if (_statusDelegate != null)
				{
					_statusDelegate(e.Message + "\r\n");
				}
				if (_ExceptionHandlerDelegate != null)
				{
					_ExceptionHandlerDelegate(e);
				}
			}
		}

		public void Send()
		{
			try
			{
				// GetStream throws when the client is not connected or Connect was never called.
				// That error reaches only the exception handler, with no status message.
				NetworkStream networkStream = _tcpClient.GetStream();

                Thread thrSend = new Thread(new ParameterizedThreadStart(SendThread));
                thrSend.IsBackground = true;
				thrSend.Start(networkStream);
			}
			catch (Exception e)
			{
				if (_ExceptionHandlerDelegate != null)
				{
					_ExceptionHandlerDelegate(e);
				}
			}
		}

		public void Cleanup()
		{
			try
			{
				if (_tcpClient != null)
				{
					try
					{
						// The stream is closed before the client, and any error from either is
						// swallowed, so the outer handler is reached only by exceptions thrown
						// outside this inner block.
						_tcpClient.GetStream().Close();
						_tcpClient.Close();
					}
					catch
					{
					}
				}
			}
			catch (Exception e)
			{
				if (_ExceptionHandlerDelegate != null)
				{
					_ExceptionHandlerDelegate(e);
				}
			}
		}
	

		//
		// members
		//
		private TcpClient _tcpClient;
		private Thread _thrRecv;
		private FileCompleteDelegate _filecomplete;
		private StatusDelegate _statusDelegate;
		private ProgressDelegate _progressDelegate;

        /// <summary>
        /// RemoteIP starts at this default until the caller sets it.
        /// </summary>
        private string _strRemoteIP = "1.1.1.1";
		private string _strFileName;
		private string _strFileNameForServer = "";
		private string _RecvFolder;
		private int    _iRemotePort;

		/// <summary>
		/// Both counters are shared by the send and receive threads and persist across transfers.
		/// </summary>
		private long _iProgressBytesProcessed = 0;
		private long _iProgressBytesTotal = 0;

		private static ExceptionHandlerDelegate _ExceptionHandlerDelegate;
	}

}
