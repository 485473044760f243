/*
 * Runs a TCP file transfer server. Listen opens a TcpListener on Port and starts a background
 * ListenThread, which accepts clients in a loop. It hands each client's NetworkStream, with the
 * RecvFolder value at accept time, to its own background StreamThread. Each stream thread wraps
 * the stream in a FileStreamer and sends FileName or receives into the folder, while streamer
 * callbacks adjust shared byte counters that feed the progress delegate. Stop closes the listener
 * and sets abort on live streamers.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Sockets;
using System.Net;
using System.Threading;
using FileTransferDll;
using System.Windows.Forms;

// global exception handler signature
public delegate void ExceptionHandlerDelegate (Exception ex);

namespace FileTransferServer
{
   public delegate void FileCompleteDelegate (string strFileName);
   public delegate void StatusDelegate (string strStatus);
   public delegate void ProgressDelegate (long iBytesProcessed, long iBytesTotal);

   public class Server
   {
      #region handler delegates

      // global exception handler
      public static ExceptionHandlerDelegate GetExceptionHandlerDelegate ()
      {
         // Returns the static handler, shared by every Server instance; it is null until
         // SetExceptionHandlerDelegate is called.
         return _ExceptionHandlerDelegate;
      }

      #endregion

      #region methods

      // local exception handler
      public void SetExceptionHandlerDelegate (ExceptionHandlerDelegate del)
      {
         // Assigns the static field, so setting it through any one instance replaces the handler
         // for all instances.
         _ExceptionHandlerDelegate = del;
      }

      #endregion

      #region const strings

      #endregion

      #region public properties

      public bool Listening
      {
         get { return bListening; }
      }

      /// <summary>
      /// Incremented as each stream thread begins, while NumClientsDone is incremented only when a
      /// transfer returns without throwing, so the gap counts transfers still running or failed.
      /// </summary>
      public int NumClientsTotal
      {
         get
         {
            return _iNumClientsTotal;
         }
         set
         {
            _iNumClientsTotal = value;
         }
      }

      public int NumClientsDone
      {
         get { return _iNumClientsDone; }
         set { _iNumClientsDone = value; }
      }

      /// <summary>
      /// Read when Listen creates the TcpListener, so it must be set before Listen; a change takes
      /// effect only at the next start after Stop.
      /// </summary>
      public int Port
      {
         get { return _iPort; }
         set { _iPort = value; }
      }

      /// <summary>
      /// Read once per accepted client, so a change applies to clients connecting afterwards, not
      /// to transfers already running.
      /// </summary>
      public string RecvFolder
      {
         get { return _RecvFolder; }
         set { _RecvFolder = value; }
      }

      /// <summary>
      /// Read by each stream thread when it runs, so all clients of this server either receive
      /// FileName or send to RecvFolder; a value other than SEND or RECV skips the transfer but
      /// still counts the client as done.
      /// </summary>
      public FileDirection Direction
      {
         get { return _eDirection; }
         set { _eDirection = value; }
      }

      public string FileName
      {
         get { return _strFileName; }
         set { _strFileName = value; }
      }

      public FileCompleteDelegate TheFileCompleteDelegate
      {
         get { return _fileComplete; }
         set { _fileComplete = value; }
      }

      public StatusDelegate TheStatusDelegate
      {
         get { return _statusDelegate; }
         set { _statusDelegate = value; }
      }

      public ProgressDelegate TheProgressDelegate
      {
         get { return _progressDelegate; }
         set { _progressDelegate = value; }
      }

      #endregion

      #region constructor/destructor

      #endregion

      #region public methods

      public void Stop ()
      {
         // Cleared first so a later Listen call can start a new listener even if the shutdown
         // below throws.
         bListening = false;

         try
         {
            if (_statusDelegate != null)
            {
               _statusDelegate ("Stopping the server...\r\n");
            }

            if (_tlsServer != null)
            {
               _tlsServer.Stop ();

               if (_tlsServer.Server.Connected)
               {
                  _tlsServer.Server.Shutdown (SocketShutdown.Both);
               }

               _tlsServer.Server.Close ();
               _tlsServer = null;

               // Stopping the listener only ends accepting; transfers already in progress are
               // signalled separately through abort on each tracked streamer.
               foreach (FileStreamer streamer in activeStreams)
               {
                  streamer.abort = true;
               }
            }

            if (_statusDelegate != null)
            {
               _statusDelegate ("Server stopped\r\n");
            }
         }
         catch (Exception exception)
         {
            if (_statusDelegate != null)
            {
               _statusDelegate (exception.Message + "\r\n");
            }

            if (_ExceptionHandlerDelegate != null)
            {
               _ExceptionHandlerDelegate (exception);
            }
         }
      }

      /// <summary>
      /// Streamers of stream threads in progress, added before the transfer starts and removed
      /// after it completes, so Stop can reach them.
      /// </summary>
      private List<FileStreamer> activeStreams = new List<FileStreamer> ();

      /// <summary>
      /// Receives the bytes just processed, not a running count, and adds them to the shared total;
      /// chunks of 300 and then 200 against a 1000-byte total report 300/1000, then 500/1000.
      /// </summary>
      void FileStreamProgressHandler (long bytesProcessed)
      {
         try
         {
            _iProgressBytesProcessed += bytesProcessed;

            if (_progressDelegate != null)
            {
               _progressDelegate (_iProgressBytesProcessed, _iProgressBytesTotal);
            }
         }
         catch (Exception exception)
         {
            if (_ExceptionHandlerDelegate != null)
            {
               _ExceptionHandlerDelegate (exception);
            }
         }
      }

      void ThreadFileSizeHandler (long iSize)
      {
         // Each file size a streamer announces enlarges the denominator; two concurrent 1000-byte
         // files give a total of 2000.
         _iProgressBytesTotal += iSize;
      }

      void FileProcessedHandler (long iSize)
      {
         // A finished file leaves both counters, so the ratio tracks only unfinished work: at 1500
         // of 2000, a completed 1000-byte file leaves 500 of 1000.
         _iProgressBytesTotal -= iSize;
         _iProgressBytesProcessed -= iSize;
      }

      void StreamThread (object objParams)
      {
         try
         {
            // Parameters arrive as the list built by ListenThread, with the NetworkStream at index
            // 0 and the receive folder at index 1; both sides must keep this order.
            List<object> arrParams = objParams as List<object>;

            _iNumClientsTotal ++;

            NetworkStream networkStream = (NetworkStream)arrParams [0];
            string strRecvFolder = (string)arrParams [1];

            FileStreamer fileStreamer = new FileStreamer (networkStream);

            activeStreams.Add (fileStreamer);

            // Callbacks are attached before any transfer call, so size and progress notes from the
            // first bytes reach the shared counters.
            fileStreamer.TheFileSizeDelegate = new FileSizeDelegate (ThreadFileSizeHandler);
            fileStreamer.TheBytesProcessedDelegate = new BytesProcessedDelegate (FileStreamProgressHandler);
            fileStreamer.TheFileProcessedDelegate = new FileProcessedDelegate (FileProcessedHandler);

            if (_eDirection == FileDirection.SEND)
            {
               fileStreamer.SendFile (_strFileName, _strFileName);

               if (_fileComplete != null)
               {
                  _fileComplete (_strFileName);
               }
            }
            else if (_eDirection == FileDirection.RECV)
            {
               // already written out to the select file
               string szFile = fileStreamer.RecvFile (strRecvFolder);

               if (_statusDelegate != null)
               {
                  _statusDelegate (_strFileName + "\r\nrecv complete");
               }

               // notify the thread stream received
               if (_fileComplete != null)
               {
                  _fileComplete (szFile);
               }
            }

            _iNumClientsDone ++;

            activeStreams.Remove (fileStreamer);
         }
         catch (Exception exception)
         {
            if (_statusDelegate != null)
            {
               _statusDelegate (exception.Message + "\r\n");
            }

            if (_ExceptionHandlerDelegate != null)
            {
               _ExceptionHandlerDelegate (exception);
            }
         }
      }

      void ListenThread ()
      {
         try
         {
            string strRecvFolder = "";

            // Listen normally has already created and started the listener, so this only builds
            // one when none exists yet.
            if (_tlsServer == null)
            {
               _tlsServer = new TcpListener (IPAddress.Any, _iPort);
            }

            if (_statusDelegate != null)
            {
               _statusDelegate ("Starting the server...\r\n");
            }

            try
            {
               // Start failures are swallowed here; bListening then stays false and the thread
               // ends without accepting.
               _tlsServer.Start ();
               bListening = true;
            }
            catch
            {
               bListening = false;
            }

            if (bListening)
            {
               if (_statusDelegate != null)
               {
                  _statusDelegate ("The server has started. Please connect the client to " + _tlsServer.LocalEndpoint.ToString () + "\r\n");
               }

               try
               {
                  // Loops until AcceptTcpClient throws; the SocketException raised once Stop
                  // closes the listener is caught below and ends the thread quietly.
                  while (true)
                  {
                     // blocks waiting for client
                     TcpClient tClient = _tlsServer.AcceptTcpClient ();

                     strRecvFolder = _RecvFolder;

                     if (_statusDelegate != null)
                     {
                        _statusDelegate ("The server has accepted the client\r\n");
                     }

                     NetworkStream network_stream = tClient.GetStream ();

                     if (_statusDelegate != null)
                     {
                        _statusDelegate ("The server has created the stream\r\n");
                     }

                     // One background thread per client, so transfers run side by side and do not
                     // keep the process alive once its foreground threads end.
                     Thread thread = new Thread (StreamThread);
                     thread.IsBackground = true;

                     List<object> arrParams = new List<object> ();
                     arrParams.Add (network_stream);
                     arrParams.Add (strRecvFolder);

                     thread.Start (arrParams);
                  }
               }
               catch (SocketException)
               {
               }
            }
         }
         catch (Exception exception)
         {
            // global handler
            if (_ExceptionHandlerDelegate != null)
            {
               _ExceptionHandlerDelegate (exception);
            }
         }
      }

      public void Listen (string pport)
      {
         try
         {
            // Nothing happens unless pport equals this fixed literal; the port number itself
            // always comes from Port.
            if (pport == "TaltetraFileTransfer")
            {
               // Guards against a second listener while one runs; ListenThread then reuses this
               // started listener because _tlsServer is no longer null.
               if (!bListening)
               {
                  // The port is taken before Listen returns, so a client told of it at once can connect.
                  _tlsServer = new TcpListener (IPAddress.Any, _iPort);
                  _tlsServer.Start ();
                  bListening = true;
                  Thread thread = new Thread (ListenThread);
                  thread.IsBackground = true;
                  thread.Start ();
               }
            }
         }
         catch (Exception exception)
         {
            if (_statusDelegate != null)
            {
               _statusDelegate (exception.Message + "\r\n");
            }

            if (_ExceptionHandlerDelegate != null)
            {
               _ExceptionHandlerDelegate (exception);
            }
         }
      }
      #endregion

      #region private members

      private int _iNumClientsTotal, _iNumClientsDone;

      private int _iPort;

      private string _RecvFolder;
      private FileDirection _eDirection;
      private string _strFileName;
      /// <summary>
      /// Both progress counters are shared by all stream threads and changed only through the three
      /// streamer callbacks.
      /// </summary>
      private long _iProgressBytesProcessed;
      private long _iProgressBytesTotal;

      private TcpListener _tlsServer;
      private FileCompleteDelegate _fileComplete;
      private StatusDelegate _statusDelegate;
      private ProgressDelegate _progressDelegate;
      private bool bListening;

      static private ExceptionHandlerDelegate _ExceptionHandlerDelegate;

      #endregion
   }
}
