/*
 * Moves an exam data file between machines over a TCP file-transfer library. SendExamDatFile
 * starts a server on a free local port and returns this machine's IPv4 addresses and that port.
 * FilePull points a client at one of a list of addresses and blocks until the file arrives, a wait
 * runs out, or a cancel is requested. The client's progress, completion and exception callbacks
 * all set the private FileReceived flag, which FilePull's polling loops read to stop waiting. The
 * cancelAddFile flag is cleared whenever it causes a return, so the next pull starts uncancelled.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Sockets;
using System.Net;
namespace ExamData
{
    public abstract class AbstractShell
    {
        /// <summary>
        /// Created on the first FilePull and then reused; every call overwrites its port, receive
        /// folder, address and callbacks.
        /// </summary>
        public FileTransferClient.Client m_fileClient;

        public FileTransferServer.Server m_FileSvr;

        /// <summary>
        /// When true, SendExamDatFile keeps the existing server and only reconfigures it, so
        /// m_FileSvr must already be set. When false, any running server is stopped and a new one
        /// is created.
        /// </summary>
        public bool fileSvrSetup;

        /// <summary>
        /// Volatile so that a value set on another thread is seen by FilePull's polling loops
        /// without caching.
        /// </summary>
        protected volatile bool cancelAddFile;

        /// <summary>
        /// Reset at the start of each pull and set true by any of the three callbacks, whether the
        /// transfer succeeded or failed.
        /// </summary>
        private bool FileReceived = false;

        /// <summary>
        /// Blocks the calling thread through up to three waits, each capped at
        /// StaticValues.MaxWaitTime (300000 ms). The first waits for a connection, the second for
        /// the file to appear on disk, and the third for the received flag, so the worst case is
        /// about fifteen minutes. It returns nothing, so whether the file arrived is only visible
        /// on disk.
        /// </summary>
        public void FilePull(int m_Port, string[] IPs, string ExpectedFilePath)
        {
            if (m_fileClient == null) m_fileClient = new FileTransferClient.Client();
            utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FileTransfer, "receivefile {0}", ExpectedFilePath);
            m_fileClient.RemotePort = m_Port;
            // The receive folder is the directory of the expected path plus a separator, e.g.
            // C:\x\exam.dat gives C:\x\.
            m_fileClient.RecvFolder = System.IO.Path.GetDirectoryName(ExpectedFilePath) + System.IO.Path.DirectorySeparatorChar;
            // Cleared before the callbacks are wired, so a true left over from an earlier pull
            // cannot end these waits at once.
            FileReceived = false;
            m_fileClient.TheProgressDelegate = ReceiveFileProgress;
            m_fileClient.TheFileCompleteDelegate = FileComplete;
            m_fileClient.SetExceptionHandlerDelegate(FileTransferException);

            utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FileTransfer, "setting IPs={0}", string.Join(",", IPs));
            // A single address gets one connect attempt. With several addresses, each is tried in
            // turn.
            if (IPs.Length == 1)
            {
                m_fileClient.RemoteIP = IPs[0];
                m_fileClient.Connect();
            }
            else
            {

                for (int i = 0; i < IPs.Length; i++)
                {
                    m_fileClient.RemoteIP = IPs[i];
                    m_fileClient.Connect();
                    // Stops at the first address that connects. If none connects, the client keeps
                    // the last address and the waits below still run.
                    if (m_fileClient.IsConnected) break;
                }

            }

            // need connection and file to be there
            if (cancelAddFile)
            {
                cancelAddFile = false;
                return;
            }
            utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FileTransfer, "check if connected file=" + ExpectedFilePath + " isconnected=" + m_fileClient.IsConnected);

            // Polls every 10 ms until the client reports connected or a callback has set
            // FileReceived. It gives up once Environment.TickCount passes the start by MaxWaitTime
            // milliseconds.
            int startTicks = Environment.TickCount;
            while ((!m_fileClient.IsConnected) && !FileReceived)
            {
                if (cancelAddFile)
                {
                    cancelAddFile = false;
                    return;
                }
                System.Threading.Thread.Sleep(10);
                if (Environment.TickCount > startTicks + examdata.StaticValues.MaxWaitTime) break;
            }
            utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FileTransfer, "wait while file not exist file=" + ExpectedFilePath);
            int waited = 0;
            int seconds = 0;
            // Sleeps in one-second steps, adding 1000 to waited each time, so with MaxWaitTime at
            // 300000 it runs at most 300 times. The file merely existing on disk ends this wait,
            // even mid-transfer.
            while (!FileReceived && !System.IO.File.Exists(ExpectedFilePath) && waited < examdata.StaticValues.MaxWaitTime)
            {
                if (cancelAddFile) { cancelAddFile = false; return; }
                utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FileTransfer, "waitting1 elapsed={0}s file={1}", seconds, ExpectedFilePath);
                seconds = seconds + 1;
                System.Threading.Thread.Sleep(1000);
                waited = waited + 1000;
            }
            utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FileTransfer, "wait till file received flag file=" + ExpectedFilePath);
            waited = 0;
            seconds = 0;
            // Existence alone is not enough here; only the flag ends this wait early. An exception
            // callback also sets the flag, so a failed transfer ends it too.
            while (!FileReceived && waited < examdata.StaticValues.MaxWaitTime)
            {
                if (cancelAddFile) { cancelAddFile = false; return; }
                utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FileTransfer, "waitting2 elapsed={0} file={1}", seconds, ExpectedFilePath);
                seconds = seconds + 1;
                System.Threading.Thread.Sleep(1000);
                waited = waited + 1000;
            }
            utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FileTransfer, "filePull Finished file=" + ExpectedFilePath);
        }

        #region connectHandling
        /// <summary>
        /// Marks the pull as received so a failing transfer does not hold FilePull in its waits
        /// until they time out.
        /// </summary>
        private void FileTransferException(Exception ex)
        {
            utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.Error, "exception ex=" + ex.ToString());
            FileReceived = true;

        }
        #endregion

        #region fileTransferWrappers
        private void FileComplete(string filename)
        {
            utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FileTransfer, "FileComplete filename=" + m_fileClient.FileName);
            FileReceived = true;
        }

        /// <summary>
        /// Treats the call as completion once a is at least b, e.g. a=500 and b=500. This sets the
        /// same flag as FileComplete.
        /// </summary>
        private void ReceiveFileProgress(long a, long b)
        {
            utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FileTransfer, "ReceiveFileProgress a={0} b={1}", a, b);
            if (a >= b)
            {
                utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FileTransfer, "ReceiveFileComplete filename=" + m_fileClient.FileName);
                FileReceived = true;
            }
        }
        #endregion


        /// <summary>
        /// Offers the named file for sending and returns a two-string array: the comma-joined local
        /// IPv4 addresses and the listening port as text. That shape matches FilePull's IPs and
        /// port once split on commas and parsed. It returns null for a null or empty name.
        /// </summary>
        public string[] SendExamDatFile(string szFileName)
        {
            //szFileName must be a full path
            if (!string.IsNullOrEmpty(szFileName))
            {
                utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FileTransfer, "SendExamDataFile setup send filename=" + szFileName);
                // Stop at this point to prevent multiple file requests
                if (!fileSvrSetup)
                {
                    if (m_FileSvr != null)
                    {
                        utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FileTransfer, "stopping current upload=" + m_FileSvr.FileName);
                        m_FileSvr.Stop();
                        m_FileSvr = new FileTransferServer.Server();
                    }
                    else m_FileSvr = new FileTransferServer.Server();
                }

                m_FileSvr.Direction = FileTransferDll.FileDirection.SEND;
                // The port is the first one at or above 30020 that has no active TCP or UDP
                // listener.
                m_FileSvr.Port = GetSparePort(-1);
                m_FileSvr.FileName = szFileName;
                utils.Log.LogMessage("exam.client.transfer", utils.LogLevel.FileTransfer, "Listen delegates added progress={0} complete={1}", m_FileSvr.TheProgressDelegate, m_FileSvr.TheFileCompleteDelegate);
                m_FileSvr.Listen("TaltetraFileTransfer");
                utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.FileTransfer, "SendExamDatFile listen for client filename=" + m_FileSvr.FileName);
                string[] returnvals = new string[2];
                // Joins with a single comma. Two interfaces give "a,b", and no usable interface
                // gives an empty string.
                returnvals[0] = string.Join(','+"", GetLocalIPAddresses().ToArray());
                returnvals[1] = m_FileSvr.Port.ToString();
                return returnvals;
            }
            else return null;
        }

        #region utility functions

        /// <summary>
        /// Collects IPv4 addresses from interfaces that are up and are not loopback, tunnel or
        /// unknown. A failure on one interface is logged and that interface is skipped. A failure
        /// listing interfaces returns whatever was gathered, possibly an empty list.
        /// </summary>
        private static List<string> GetLocalIPAddresses()
        {
            List<string> localIPs = new List<string>();
            try
            {
                System.Net.NetworkInformation.NetworkInterface[] interfaces = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces();
                for (var i = 0; i < interfaces.Length; i++)
                {
                    System.Net.NetworkInformation.NetworkInterface item = interfaces[i];
                    try
                    {
                        if (item.OperationalStatus == System.Net.NetworkInformation.OperationalStatus.Up)
                        {
                            // filter out virtual network interfaces
                            if (item.NetworkInterfaceType == System.Net.NetworkInformation.NetworkInterfaceType.Loopback ||
                                item.NetworkInterfaceType == System.Net.NetworkInformation.NetworkInterfaceType.Tunnel ||
                                item.NetworkInterfaceType == System.Net.NetworkInformation.NetworkInterfaceType.Unknown)
                            {
                                continue;
                            }

                            System.Net.NetworkInformation.IPInterfaceProperties properties = item.GetIPProperties();
                            System.Net.NetworkInformation.UnicastIPAddressInformationCollection uniCast = properties.UnicastAddresses;
                            foreach (System.Net.NetworkInformation.UnicastIPAddressInformation addr in uniCast)
                            {
                                string ip = addr.Address.ToString();
                                // only IPv4 addresses are used
                                if (ip.Contains(".")) localIPs.Add(ip);
                            }
                        }
                    }
                    catch (Exception exc)
                    {
                        utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.Error, "exception in getlocalIPaddresses INNER loop error={0}", exc);
                    }
                }
            }
            catch (Exception ex)
            {
                utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.Error, "exception in getlocalIPaddresses OUTER loop error={0}", ex);
            }
            return localIPs;
        }

        /// <summary>
        /// A negative start means the default of 30020.
        /// </summary>
        private int GetSparePort(int pStartPort)
        {
            if (pStartPort < 0) pStartPort = 30020;
            try
            {

                System.Net.NetworkInformation.IPGlobalProperties ipprops;
                System.Net.IPEndPoint[] ipendp_tcp = null;
                System.Net.IPEndPoint[] ipendp_udp = null;
                try
                {
                    ipprops = System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties();
                    ipendp_tcp = ipprops.GetActiveTcpListeners();
                    ipendp_udp = ipprops.GetActiveUdpListeners();
                }
                catch (Exception exc)
                {
                    utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.Error, "exception in clienshell.getspareport getipglobalproperties error={0}", exc);
                }
                int i = pStartPort;
                List<Int32> portarray = new List<Int32>();
                bool found = false;
                // If the listener lookup above failed, these arrays are still null and this loop
                // throws. The outer catch logs that and rethrows it.
                foreach (System.Net.IPEndPoint o in ipendp_tcp)
                    portarray.Add(o.Port);
                foreach (System.Net.IPEndPoint o in ipendp_udp)
                    portarray.Add(o.Port);

                // Steps upward past every port found in the listener list. With listeners on 30020
                // and 30021, the result is 30022. The loop stops once i reaches 65535 and returns
                // it without checking that port.
                do
                {
                    found = true;
                    foreach (Int32 item in portarray)
                    {
                        if (item == i)
                        {
                            found = false;
                            break;
                        }
                    }
                    if (!found) i = i + 1;
                }
                while (i < 65535 && !found);
                ipendp_tcp = null;
                ipendp_udp = null;
                return i;
            }
            catch (Exception exc)
            {
                utils.Log.LogMessage("exam.shell.transfer", utils.LogLevel.Error, "exception in getspareport error={0}", exc);
                throw;
            }
        }

        #endregion
    }
}
