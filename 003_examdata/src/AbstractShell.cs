/*
 * Moves exam files between machines through a file-transfer client and server. FilePull points the
 * client at a receive folder and tries the given addresses in turn. It then blocks the calling
 * thread through three bounded waits, which end when the completion or exception callback sets the
 * shared received flag, when the file appears, or when time runs out. SendExamDatFile is the
 * sending side: it listens on a free port found by GetSparePort and returns the local addresses
 * and the port that a peer needs to pull from it. A volatile cancel flag, checked in every wait,
 * lets another thread abandon a pull.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Threading;
using System.IO;
using LanviRo;
using System.Net.NetworkInformation;
using System.Net;
using System.Resources;
using examdata;

namespace ExamData
{
    /// <summary>
    /// Each derived shell gets its own client, server and flags, and they are shared by every pull
    /// and send made through that instance.
    /// </summary>
    public abstract class AbstractShell
    {
        /// <summary>
        /// Marked volatile so that a write from another thread is seen by FilePull's polling loops.
        /// It is reset to false when a cancel is acted on, so the next pull is not cancelled at
        /// once.
        /// </summary>
        protected volatile bool cancelAddFile = false;

        #region file transfer

            #region FilePull
            /// <summary>
            /// Specific file client for pulling new files from the server
            /// </summary>
        public FileTransferClient.Client m_fileClient;
        /// <summary>
        /// Written by the FileComplete and FileTransferException callbacks and read by FilePull's
        /// wait loops. It is cleared at the start of each pull.
        /// </summary>
        private bool FileReceived;
        /// <summary>
        /// While true, SendExamDatFile keeps the current m_FileSvr and only changes its port and
        /// file name.
        /// </summary>
        public bool fileSvrSetup;
        public FileTransferServer.Server m_FileSvr;
        /// <summary>
        /// Returns nothing, so success and timeout look the same to the caller. Whether the file
        /// exists at ExpectedFilePath afterwards is the real result.
        /// </summary>
        public void FilePull(int m_Port, string[] IPs, string ExpectedFilePath)
        {
                //Use File Transfer to recieve file
                if (m_fileClient == null)
                    m_fileClient = new FileTransferClient.Client();
                utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FINE, "receivefile {0}", ExpectedFilePath);
                m_fileClient.RemotePort = m_Port;
                
                // The client receives into the folder of the expected path. For example, a path of
                // C:\x\exam.dat gives a receive folder of C:\x\ with the trailing separator added.
                m_fileClient.RecvFolder = Path.GetDirectoryName(ExpectedFilePath)+Path.DirectorySeparatorChar;
                FileReceived = false;
                m_fileClient.TheProgressDelegate = new FileTransferClient.ProgressDelegate(ReceiveFileProgress);
                m_fileClient.TheFileCompleteDelegate = new FileTransferClient.FileCompleteDelegate(FileComplete);
                // The callbacks are wired before Connect so that an early completion or error is
                // not missed by the waits below.
                m_fileClient.SetExceptionHandlerDelegate(new ExceptionHandlerDelegate(FileTransferException));
                
                // set ip
                utils.Log.LogMessage("exam.shell.transfer",
                  utils.LogLevel.FINE, "setting IPs={0}", string.Join(",", IPs));
                // With several addresses, each one is tried until one reports IsConnected. If none
                // connects, the last address stays set and the waits below run to their limits.
                if (IPs.Length == 1) {
                    m_fileClient.RemoteIP = IPs[0];
                    m_fileClient.Connect();
                } else {
                    for (int i = 0; i < IPs.Length; i++) {
                        m_fileClient.RemoteIP = IPs[i];
                        m_fileClient.Connect();
                        if (m_fileClient.IsConnected) break;
                    }
                }

                if (cancelAddFile)
                {
                    cancelAddFile = false;
                    return;
                }

                utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FINE,
                    "check if connected file=" + ExpectedFilePath + " isconnected=" + m_fileClient.IsConnected);
                // The first wait polls every 10 ms and ends on connection, on receipt, or after
                // StaticValues.MaxWaitTime, which is 300000 ms.
                int Start = Environment.TickCount;
                while (!m_fileClient.IsConnected && !FileReceived)
                {
                    if (cancelAddFile)
                    {
                        cancelAddFile = false;
                        return;
                    }
                    Thread.Sleep(10); // Add unnecessary Wait to be nice to CPU
                    if (Environment.TickCount > Start + StaticValues.MaxWaitTime)
                    {
                        break;
                    }
                }


                utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FINE,
                    "wait while file not exist file=" + ExpectedFilePath);

                // The second wait polls once a second and also ends when the file shows up on
                // disk. The elapsed count adds only the sleeps, so each wait can use up to 300
                // seconds, and the three waits together can last about 900 seconds.
                int elapsed = 0;
                int i1 = 0;
                while (!FileReceived && !File.Exists(ExpectedFilePath) && elapsed < StaticValues.MaxWaitTime)
                {
                    if (cancelAddFile)
                    {
                        cancelAddFile = false;
                        return;
                    }
                    utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FINE,
                        "waitting1 elapsed={0}s file={1}", i1, ExpectedFilePath);
                    i1++;
                    Thread.Sleep(1000); // Add unnecessary Wait to be nice to CPU
                    elapsed += 1000;
                }

                utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FINE,
                     "wait till file received flag file=" + ExpectedFilePath);

                // The third wait watches only the flag, because the file may already exist while
                // it is still being written.
                elapsed = 0;
                int i2 = 0;
                while (!FileReceived && elapsed < StaticValues.MaxWaitTime)
                {
                    if (cancelAddFile)
                    {
                        cancelAddFile = false;
                        return;
                    }
                    utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FINE,
                        "waitting2 elapsed={0} file={1}", i2, ExpectedFilePath);
                    i2++;
                    Thread.Sleep(1000); // Add unnecessary Wait to be nice to CPU
                    elapsed += 1000;
                }


                utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FINE,
                    "filePull Finished file=" + ExpectedFilePath);
                    
        }

        /// <summary>
        /// An error counts as done, so the waits stop at once instead of running to their timeouts.
        /// Callers still have to check that the file is really there.
        /// </summary>
        void FileTransferException(Exception ex)
        {
            utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.WARNING,
                "exception ex=" + ex.ToString());
            FileReceived = true;
        }

        void FileComplete(string filename)
        {
            utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FINE,
                "FileComplete filename=" + m_fileClient.FileName);
            FileReceived = true;
        }

        void ReceiveFileProgress(long a, long b)
        {
            utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FINE,
                "ReceiveFileProgress a={0} b={1}", a, b);
            // Completion is FileComplete's: the last progress comes before the file is closed,
            // and a reader told of it then may find the file short or still locked.
        }
            #endregion

            #region SendExamDataFile
            /// <summary>
            /// Starts a file server on a spare port that sends the given file to the client
            /// </summary>
            /// <param name="szFileName"></param>
            /// <returns>
            /// null if no file name is given
            /// first string - the comma separated IP Addresses
            /// second string - the port 
            /// </returns>
            public string[] SendExamDatFile(string szFileName)
            {         
                // A null or empty name returns null and starts no server.
                if (string.IsNullOrEmpty(szFileName)) return null;

                utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FINE, "SendExamDataFile setup send filename=" + szFileName);
                // setup exam file server
                if (!fileSvrSetup)
                {
                    // Any server that is already running is stopped before it is replaced, so its
                    // port and transfer are released.
                    if (m_FileSvr != null)
                    {
                        utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FINE,
                           "stopping current upload=" + m_FileSvr.FileName);
                        m_FileSvr.Stop();
                        m_FileSvr = new FileTransferServer.Server();
                    }
                    else {
                        m_FileSvr = new FileTransferServer.Server();
                    }
                }
                //Use File Transfer to send file
                m_FileSvr.Direction = FileTransferDll.FileDirection.SEND;
                // Passing -1 makes the search start at port 30020.
                m_FileSvr.Port = GetSparePort(-1);
                m_FileSvr.FileName = szFileName;
                utils.Log.LogMessage("exam.client.transfer", utils.LogLevel.FINE,
                    "Listen delegates added progress={0} complete={1}",
                    m_FileSvr.TheProgressDelegate, m_FileSvr.TheFileCompleteDelegate);
                // If Listen fails, for example because another process took the port after the
                // check, up to 10 more tries are made, each searching from one above the last
                // port. If all 11 tries fail, the returned port is not listening.
                m_FileSvr.Listen("TaltetraFileTransfer");
                // The port can be taken between the check and the bind: then the next spare one.
                for (int i = 0; i < 10 && !m_FileSvr.Listening; i++)
                {
                    m_FileSvr.Port = GetSparePort(m_FileSvr.Port + 1);
                    m_FileSvr.Listen("TaltetraFileTransfer");
                }
                utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FINE,
                    "SendExamDatFile listen for client filename=" + m_FileSvr.FileName);
                // The first element is the comma-joined local addresses, which is empty if none
                // were found. The second is the port as text, such as "30020".
                return new string[2] { 
                    string.Join(",", GetLocalIPAddresses().ToArray()), m_FileSvr.Port.ToString() };
            }       
            
        /// <summary>
        /// If StaticValues.TransferAddress is set, it is the only address offered. Otherwise the
        /// addresses come from interfaces that are up, skipping loopback, tunnel and unknown types.
        /// Only addresses whose text contains a dot are kept, which excludes IPv6 addresses written
        /// with colons. An interface that throws is logged and skipped, and the others are still
        /// read.
        /// </summary>
        private static List<string> GetLocalIPAddresses() {
            
            List<string> ls = new List<string>();
            if (StaticValues.TransferAddress != null) {
                ls.Add(StaticValues.TransferAddress);
                return ls;
            }
            try {
                foreach (NetworkInterface netInterface in NetworkInterface.GetAllNetworkInterfaces()) {
                    try {
                        if (netInterface.OperationalStatus == OperationalStatus.Up) {
                            if (netInterface.NetworkInterfaceType == NetworkInterfaceType.Loopback)
                                continue;
                            if (netInterface.NetworkInterfaceType == NetworkInterfaceType.Tunnel)
                                continue;
                            if (netInterface.NetworkInterfaceType == NetworkInterfaceType.Unknown)
                                continue;

                            IPInterfaceProperties props = netInterface.GetIPProperties();
                            UnicastIPAddressInformationCollection UnicastIPAddressInformationCollection = props.UnicastAddresses;
                            foreach (UnicastIPAddressInformation IPAddresses in UnicastIPAddressInformationCollection) {
                                string ip = IPAddresses.Address.ToString(); 
                                if (ip.Contains(".")) {
                                    ls.Add(ip);
                                }
                            }
                        }
                    } catch (Exception inner) {
                        utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.SEVERE,
                            "exception in getlocalIPaddresses INNER loop error={0}", inner);
                    }
                }
            } catch (Exception outer) {
                utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.SEVERE,
                    "exception in getlocalIPaddresses OUTER loop error={0}", outer);
            }
            return ls;
        }
            #endregion

            #region GetSparePort
            /// <summary>
            /// Counts upward from pStartPort, skipping every port that has an active TCP or UDP
            /// listener. For example, with a start of 30020 and listeners on 30020 and 30021, the
            /// result is 30022. The search stops at 65535 at most.
            /// </summary>
            private Int32 GetSparePort(Int32 pStartPort)
            {
                if (pStartPort < 0)
                {
                    pStartPort = 30020;
                }

                try
                {
                    IPGlobalProperties ipGP = null;
                    IPEndPoint[] ipEP = null;
                    IPEndPoint[] udpEP = null;

                    try
                    {
                        ipGP = IPGlobalProperties.GetIPGlobalProperties();
                        ipEP = ipGP.GetActiveTcpListeners();
                        udpEP = ipGP.GetActiveUdpListeners();
                    }
                    catch (Exception e)
                    {
                        utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.SEVERE,
                            "exception in clienshell.getspareport getipglobalproperties error={0}", e);
                    }

                    Int32 retPort = pStartPort;
                    List<int> ports = new List<int>();
                    Boolean validPort = false;

                    foreach (IPEndPoint p in ipEP)
                    {
                        ports.Add(p.Port);
                    }
                    foreach (IPEndPoint p in udpEP)
                    {
                        ports.Add(p.Port);
                    }

                    do {
                        validPort = true;

                        foreach (Int32 nPort in ports) {
                            if (nPort == retPort) {
                                validPort = false;
                                break;
                            }
                        }
                        if (!validPort) {
                            retPort++;
                        }

                    } while (retPort<65535 && !validPort);

                    ipEP = null;
                    udpEP = null;

                    return retPort;
                }
                catch (Exception err)
                {
                    utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.SEVERE, 
                        "exception in getspareport error={0}", err);
                    throw (err);
                }
            }
            #endregion

        #endregion        

    }
}
