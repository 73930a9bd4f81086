/*
 * Moves exam files between machines through the file-transfer client and server types. FilePull
 * connects a reused client to one of several addresses. It then blocks the calling thread until
 * the file arrives, the transfer fails, the pull is cancelled or the time limits run out.
 * SendExamDatFile sets up a server to send one file on a free port and returns this machine's IPv4
 * addresses and that port. The three private callbacks are attached to the client on each pull,
 * and each of them ends the wait by setting FileReceived. Another thread stops a pull by setting
 * cancelAddFile, and the pull clears that flag when it sees it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.NetworkInformation;
using System.Threading;

using examdata;
using utils;

namespace ExamData
{
    public abstract class AbstractShell
    {
        /// <summary>
        /// Set from another thread to abort FilePull; volatile so each poll reads the current
        /// value. A pull that sees it true clears it and returns, so one request cancels at most
        /// one pull.
        /// </summary>
        protected volatile bool cancelAddFile = false;
        /// <summary>
        /// Created on the first pull and reused afterwards; each pull overwrites its port, folder,
        /// address and callbacks.
        /// </summary>
        public FileTransferClient.Client m_fileClient;

		/// <summary>
		/// Polled by FilePull's wait loops and reset at the start of each pull. Any of the three
		/// callbacks sets it, so an error ends the wait just as a finished file does.
		/// </summary>
		private bool FileReceived = false;
		/// <summary>
		/// While false, each send stops and replaces any existing server; while true, the existing
		/// server object is reconfigured as it is.
		/// </summary>
		public bool fileSvrSetup = false;
		public FileTransferServer.Server m_FileSvr;

        public void FilePull(int m_Port, string[] IPs, string ExpectedFilePath)
        {
			if (m_fileClient == null)
			{
				m_fileClient = new FileTransferClient.Client();
			}

            Log.LogMessage("exam.shell.transfer", LogLevel.DEBUG, "receivefile {0}", ExpectedFilePath);

			m_fileClient.RemotePort = m_Port;
            // The client saves into the folder of the expected path, with a trailing separator
            // added, e.g. a path ending in folder\exam.dat gives folder\.
            m_fileClient.RecvFolder = Path.GetDirectoryName(ExpectedFilePath) + Path.DirectorySeparatorChar;
            FileReceived = false;
			m_fileClient.TheProgressDelegate = new FileTransferClient.ProgressDelegate(this.ReceiveFileProgress);
            m_fileClient.TheFileCompleteDelegate = new FileTransferClient.FileCompleteDelegate(this.FileComplete);
			m_fileClient.SetExceptionHandlerDelegate(this.FileTransferException);
            Log.LogMessage("exam.shell.transfer", LogLevel.DEBUG, "setting IPs={0}", String.Join(",", IPs));
			// With several addresses each is tried in array order until one reports connected; if
			// none does, RemoteIP stays at the last one tried.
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
					if (m_fileClient.IsConnected)
					{
						break;
					}
				}
			}

            if (cancelAddFile)
            {
                cancelAddFile = false;
                return;
            }

            Log.LogMessage("exam.shell.transfer", LogLevel.DEBUG, "check if connected file=" + ExpectedFilePath + " isconnected=" + m_fileClient.IsConnected);
			// First wait: polls every 10 ms until the client connects or the flag is set, and
			// gives up after StaticValues.MaxWaitTime (300,000 ms) measured by
			// Environment.TickCount. A timeout does not return; it falls through to the next
			// waits.
			int startTime = Environment.TickCount;
			while ((!m_fileClient.IsConnected) && (!FileReceived))
			{
                if(cancelAddFile)
                {
                    cancelAddFile = false;
                    return;
                }

                Thread.Sleep(10);
                //check if it takes more than 5 mins to connect
                if (Environment.TickCount > (startTime + StaticValues.MaxWaitTime))
                {
                	break;
                }
			}

            Log.LogMessage("exam.shell.transfer", LogLevel.DEBUG, "wait while file not exist file=" + ExpectedFilePath);
			int waitTime = 0;
			int elapsed = 0;
			// Second wait: one-second steps until the file exists on disk or the flag is set, also
			// capped at MaxWaitTime. Existence alone ends this loop, so the third loop still waits
			// for the flag.
			while ((!FileReceived) && (!File.Exists(ExpectedFilePath)) && (waitTime < StaticValues.MaxWaitTime))
			{
                if (cancelAddFile)
                {
                    cancelAddFile = false;
                    return;
                }
                Log.LogMessage("exam.shell.transfer", LogLevel.DEBUG, "waitting1 elapsed={0}s file={1}", elapsed, ExpectedFilePath);
                elapsed++;
                Thread.Sleep(1000);
                waitTime += 1000;
			}

            Log.LogMessage("exam.shell.transfer", LogLevel.DEBUG, "wait till file received flag file=" + ExpectedFilePath);
			// Third wait: one-second steps on the flag alone. Together the three waits can block
			// for about three times MaxWaitTime, around 15 minutes, and the method returns
			// normally whether or not the file arrived.
			waitTime = 0;
			elapsed = 0;
			while ((!FileReceived) && (waitTime < StaticValues.MaxWaitTime))
			{
                if (cancelAddFile)
                {
                    cancelAddFile = false;
                    return;
                }
                Log.LogMessage("exam.shell.transfer", LogLevel.DEBUG, "waitting2 elapsed={0} file={1}", elapsed, ExpectedFilePath);
                elapsed++;
                Thread.Sleep(1000);
                waitTime += 1000;
			}

			Log.LogMessage("exam.shell.transfer", LogLevel.DEBUG, "filePull Finished file=" + ExpectedFilePath);
        }
		
		/// <summary>
		/// Setting the flag lets FilePull stop waiting instead of running out its timeouts. Callers
		/// must check the file themselves to tell a failure from a success.
		/// </summary>
		private void FileTransferException(Exception ex)
		{
			Log.LogMessage("exam.shell.transfer", LogLevel.ERROR, "exception ex=" + ex.ToString());
			FileReceived = true;
		}

		private void FileComplete(string filename)
		{
            Log.LogMessage("exam.shell.transfer", LogLevel.DEBUG, "FileComplete filename=" + m_fileClient.FileName);
            FileReceived = true;
		}

		private void ReceiveFileProgress(long a, long b)
		{
            Log.LogMessage("exam.shell.transfer", LogLevel.DEBUG, "ReceiveFileProgress a={0} b={1}", a, b);
			// Counts the transfer as finished once the first value reaches the second, e.g.
			// (1048576, 1048576) or (10, 8) both set the flag.
			if (a >= b)
			{
                Log.LogMessage("exam.shell.transfer", LogLevel.DEBUG, "ReceiveFileComplete filename=" + m_fileClient.FileName);
				FileReceived = true;
			}
		}

        #region Sending File
        /// <summary>
        /// Returns null for a null or empty name. Otherwise it returns two strings: this machine's
        /// IPv4 addresses joined by commas, and the listening port as text.
        /// </summary>
        public string[] SendExamDatFile(string szFileName)
        {
			if (!string.IsNullOrEmpty(szFileName))
			{
				// server is sender so where to listen
                Log.LogMessage("exam.shell.transfer", LogLevel.DEBUG, "SendExamDataFile setup send filename=" + szFileName);
                if (!fileSvrSetup)
                {
			        if (m_FileSvr != null)
			        {
                        Log.LogMessage("exam.shell.transfer", LogLevel.DEBUG, "stopping current upload=" + m_FileSvr.FileName);
            	        m_FileSvr.Stop();
            	        m_FileSvr = new FileTransferServer.Server();
			        }
			        else
	                {
                        m_FileSvr = new FileTransferServer.Server();
                    }
                }
				m_FileSvr.Direction = FileTransferDll.FileDirection.SEND;
				// A port is searched for afresh on every call, starting at 30020.
				m_FileSvr.Port = GetSparePort(-1);
				m_FileSvr.FileName = szFileName;

                Log.LogMessage("exam.client.transfer", LogLevel.DEBUG, "Listen delegates added progress={0} complete={1}", m_FileSvr.TheProgressDelegate, m_FileSvr.TheFileCompleteDelegate);
                m_FileSvr.Listen("TaltetraFileTransfer");
                Log.LogMessage("exam.shell.transfer", LogLevel.DEBUG, "SendExamDatFile listen for client filename=" + m_FileSvr.FileName);
				return new string[] { String.Join(",", GetLocalIPAddresses().ToArray()), m_FileSvr.Port.ToString() };
			}
			return null;
        }
        
        /// <summary>
        /// Collects addresses from interfaces that are up, skipping loopback, tunnel and unknown
        /// types; an address is kept when its text contains a dot. A failure on one interface is
        /// logged and that interface is skipped. A failure while listing the interfaces returns
        /// whatever was gathered so far, which may be an empty list.
        /// </summary>
        static List<string> GetLocalIPAddresses()
        {
            List<String> foundIPAddresses = new List<string>();
            
            try
            {
                foreach (NetworkInterface n in NetworkInterface.GetAllNetworkInterfaces())
                {
                    try
                    {
                        if (n.OperationalStatus == OperationalStatus.Up)
                        {
                            if (n.NetworkInterfaceType == NetworkInterfaceType.Loopback)
                            {
                                continue;
                            }
                            if (n.NetworkInterfaceType == NetworkInterfaceType.Tunnel)
                            {
                                continue;
                            }
                            if (n.NetworkInterfaceType == NetworkInterfaceType.Unknown)
                            {
                                continue;
                            }

                            foreach (UnicastIPAddressInformation ip in n.GetIPProperties().UnicastAddresses)
                            {
                                string addr = ip.Address.ToString();
                                if (addr.Contains("."))
                                {
                                    foundIPAddresses.Add(addr);
                                }
                            }

                        }
                    }
                    catch (Exception ex)
                    {
                        Log.LogMessage("exam.shell.transfer", LogLevel.WARN, "exception in getlocalIPaddresses INNER loop error={0}", ex);
                    }
                }
            }
            catch (Exception ex2)
            {
                Log.LogMessage("exam.shell.transfer", LogLevel.WARN, "exception in getlocalIPaddresses OUTER loop error={0}", ex2);
            }
            return foundIPAddresses;
        }
        
        /// <summary>
        /// Returns the first port at or above the start (30020 when the start is negative) that no
        /// active TCP or UDP listener uses. For example, with listeners on 30020 and 30021 it
        /// returns 30022. The search stops once the port reaches 65535.
        /// </summary>
        private int GetSparePort(int pStartPort)
        {
            if (pStartPort < 0)
            {
                pStartPort = 30020;
            }

            try
            {
				IPEndPoint[] endPoints = null;
				IPEndPoint[] endPointsUDP = null;
				
				try
				{
					IPGlobalProperties ipGlobalProperties = IPGlobalProperties.GetIPGlobalProperties();
					endPoints = ipGlobalProperties.GetActiveTcpListeners();
					endPointsUDP = ipGlobalProperties.GetActiveUdpListeners();
				}
				catch (Exception ex)
				{
                    Log.LogMessage("exam.shell.transfer", LogLevel.WARN, "exception in clienshell.getspareport getipglobalproperties error={0}", ex);
				}
			
				var StartPort = pStartPort; // start with the initial starting port
				var PortList = new List<int>(); //declare a temp list to hold ports
				bool isAvailable = false; //set to false to initialise

                // TCP and UDP ports share one list, so a port busy in either protocol is passed
                // over.
                foreach (IPEndPoint endPoint in endPoints)
                {
                    PortList.Add(endPoint.Port); //add active TCP Ports
                }

                foreach (IPEndPoint endPoint in endPointsUDP)
                {
                     PortList.Add(endPoint.Port); //add active UDP Ports
                }

                // start looping
                do
                {
                    isAvailable = true;   // initialise loop
                    foreach (int PortVal in PortList)
                    {
                            if (PortVal == StartPort)
                            {
                                isAvailable = false;
                                break;
                            }
                    }

                    if (!isAvailable)
                        StartPort++;   // increment port by 1

                } while ((StartPort < 65535) && (!isAvailable));
				
				endPoints = null;
				endPointsUDP = null;

                return StartPort;
            }
            catch (Exception ex)
            {
                Log.LogMessage("exam.shell.transfer", LogLevel.WARN, "exception in getspareport error={0}", ex);
                throw ex;
            }
        }
        #endregion
    }
}
