using System;
using System.Net;
using System.Net.Sockets;
using System.Collections.Generic;
using System.Threading;
using FileTransferDll;

namespace FileTransferServer
{
	public delegate void StatusDelegate(string text);
	public delegate void FileCompleteDelegate(string filename);
	public delegate void ProgressDelegate(long current, long target);

	// main server class
	public class Server
	{
		/// The ExceptionHandlerDelegate that can be set from outside to allow
		/// exceptions to be handled by the calling class
		/// This field is static so we can share it across all threads
		static ExceptionHandlerDelegate _ExceptionHandlerDelegate = null;

		/// <summary>
		/// public method used to set the Exception Handler on this class so
		/// that calling functions can handle any unexpected exceptions
		/// </summary>
		public void SetExceptionHandlerDelegate(ExceptionHandlerDelegate del)
		{
			_ExceptionHandlerDelegate = del;
		}


		/// <summary>
		/// public method used to get the Exception Handler on this class so
		/// that calling functions can use it for exception handling
		/// </summary>
		public static ExceptionHandlerDelegate GetExceptionHandlerDelegate()
		{
			return _ExceptionHandlerDelegate;
		}

		// number of clients processed
		private int _iNumClientsTotal;

		// number of clients completed
		private int _iNumClientsDone;

		// list of the streams that are currently active
		List<FileStreamer> activeStreams = new List<FileStreamer>();

		// whether the server is listening
		public bool Listening
		{
			get { return bListening; }
		}

		// number of clients that have connected
		public int NumClientsTotal
		{
			get { return _iNumClientsTotal; }
			set { _iNumClientsTotal = value; }
		}

		// number of clients that have been transferred through
		public int NumClientsDone
		{
			get { return _iNumClientsDone; }
			set { _iNumClientsDone = value; }
		}
		
		// port that the server should listen on
		private int _iPort;
		public int Port
		{
			get { return _iPort; }
			set { _iPort = value; }
		}

		// folder that the server should recv files to
		private string _RecvFolder;

		// folder that the server should recv files to
		public string RecvFolder
		{
			get { return _RecvFolder; }
			set { _RecvFolder = value; }
		}

		// direction of the files we are transferring: SEND, RECV or NONE
		private FileDirection _eDirection;
		
		// direction of the files we are transferring: SEND, RECV or NONE
		public FileDirection Direction
		{
			get { return _eDirection; }
			set { _eDirection = value; }
		}

		// file that we are sending
		private string _strFileName;
		// file that we are sending
		public string FileName
		{
			get { return _strFileName; }
			set { _strFileName = value; }
		}

		// the delegate that works as an event
		private FileCompleteDelegate _fileComplete;
		
		// the delegate that works as an event
		public FileCompleteDelegate TheFileCompleteDelegate
		{
			get { return _fileComplete; }
			set { _fileComplete = value; }
		}

		// the delegate that works as an event
		private StatusDelegate _statusDelegate;

		// the delegate that works as an event
		public StatusDelegate TheStatusDelegate
		{
			get { return _statusDelegate; }
			set { _statusDelegate = value; }
		}

		// the delegate that works as an event
		private ProgressDelegate _progressDelegate;
		// the delegate that works as an event
		public ProgressDelegate TheProgressDelegate
		{
			get { return _progressDelegate; }
			set { _progressDelegate = value; }
		}

		// number of bytes that we have processed in stream handling
		private long _iProgressBytesProcessed;
		// number of bytes that we have planned to process
		private long _iProgressBytesTotal;
		

		// listening port
		private TcpListener _tlsServer;

		// whether we are listening or not
		private bool bListening = false;

		/// <summary>
		/// method to stop listening for connections
		/// </summary>
		public void Stop()
		{
			bListening = false;
			try
			{
				if (_statusDelegate != null)
				{
					_statusDelegate("Stopping the server...\r\n");
				}

				if (_tlsServer != null)
				{
					// stop the listening process if we have one
					_tlsServer.Stop();

					// let's kill all our thread connections by
					//  shutting down all connections
					if (_tlsServer.Server.Connected)
					{
						_tlsServer.Server.Shutdown(SocketShutdown.Both);
					}
					_tlsServer.Server.Close();
					_tlsServer = null;

					lock (activeStreams)
					{
						foreach (FileStreamer stream in activeStreams)
						{
							stream.abort = true;
						}
					}
					
				}

				if (_statusDelegate != null)
				{
					_statusDelegate("Server stopped\r\n");
				}
					
			}
			catch (Exception ex)
			{
				if (_statusDelegate != null)
				{
					_statusDelegate(ex.Message+"\r\n");
				}
				if (_ExceptionHandlerDelegate != null)
				{
					_ExceptionHandlerDelegate(ex);
				}
			}
		}

		/// <summary>
		/// handler method to add progress bytes to the total progress bytes
		/// </summary>
		/// <param name="bytesProcessed">number of bytesProcessed to increase
		/// the total number of bytesProcessed by</param>
		private void FileStreamProgressHandler(long bytesProcessed)
		{
			try
			{
				long processed = Interlocked.Add(ref _iProgressBytesProcessed, bytesProcessed);
				if (_progressDelegate != null)
				{
					_progressDelegate(processed, Interlocked.Read(ref _iProgressBytesTotal));
				}
			}
			catch (Exception ex)
			{
				if (_ExceptionHandlerDelegate != null)
				{
					_ExceptionHandlerDelegate(ex);
				}
			}
		}

		/// <summary>
		/// handler method to add to the total file size of the files being streamed
		/// </summary>
		/// <param name="iSize">the filesize that we should increase the total filesize by</param>
		private void ThreadFileSizeHandler(long iSize)
		{
			Interlocked.Add(ref _iProgressBytesTotal, iSize);
		}

		/// <summary>
		/// handler to use once a file has been processed
		/// pulls the total size back to not include this file any more
		/// </summary>
		/// <param name="iSize">the filesize that we should decrease the total filsize by</param>
		private void FileProcessedHandler(long iSize)
		{
			// remove it from the total bytes
			Interlocked.Add(ref _iProgressBytesTotal, -iSize);
			Interlocked.Add(ref _iProgressBytesProcessed, -iSize);
		}

		/// <summary>
		/// StreamThread is invoked by a thread to call the sendFile or recvFile method
		/// </summary>
		/// <param name="objParams">a list holding the NetworkStream that has been accepted
		/// from a connection and the folder to recv files to</param>
		private void StreamThread(object objParams)
		{
			try
			{
				List<object> paramList = objParams as List<object>;
				// increment the number of clients currently connected
				Interlocked.Increment(ref _iNumClientsTotal);

				NetworkStream n = (NetworkStream)paramList[0];
				string strRecvFolder = ((string)paramList[1]);

				FileStreamer stream = new FileStreamer(n);
				lock (activeStreams) { activeStreams.Add(stream); }

				stream.TheFileSizeDelegate = new FileSizeDelegate(ThreadFileSizeHandler);
				stream.TheBytesProcessedDelegate = new BytesProcessedDelegate(FileStreamProgressHandler);
				stream.TheFileProcessedDelegate = new FileProcessedDelegate(FileProcessedHandler);

				// depending on the direction, call the correct method
				if (_eDirection == FileDirection.SEND)
				{
					stream.SendFile(_strFileName, _strFileName);
					if (_fileComplete != null)
					{
						_fileComplete(_strFileName);
					}
				}
				else if (_eDirection == FileDirection.RECV)
				{
					string strFilename = stream.RecvFile(strRecvFolder);
					if (_statusDelegate != null)
					{
						_statusDelegate(_strFileName + "\r\nrecv complete");
					}

					if (_fileComplete != null)
					{
						_fileComplete(strFilename);
					}
				}
				
				// increment the number of completed clients
				Interlocked.Increment(ref _iNumClientsDone);

				lock (activeStreams) { activeStreams.Remove(stream); }
			}
			catch (Exception ex)
			{
				if (_statusDelegate != null)
				{
					_statusDelegate(ex.Message+"\r\n");
				}
				if (_ExceptionHandlerDelegate != null)
				{
					_ExceptionHandlerDelegate(ex);
				}
			}
		}

		/// <summary>
		/// ListenThread listens for new connections, and if there is one,
		/// it creates a new thread to handle it
		/// </summary>
		private void ListenThread()
		{
			try
			{
				string strRecvFolder = "";
				// start listening
				if (_tlsServer == null)
				{
					_tlsServer = new TcpListener(IPAddress.Any, _iPort);
				}
				
				if (_statusDelegate != null)
				{
					_statusDelegate("Starting the server...\r\n");
				}
				
				// our client's NetworkStream
				NetworkStream n = null;

				// tcpClient that was recieved from listening
				TcpClient client;

				try
				{
					// start the listener
					_tlsServer.Start();
					bListening = true;
				}
				catch
				{
					// silent failure. just don't start
					bListening = false;
				}

				if (bListening == false)
				{
					return;
				}

				if (_statusDelegate != null)
				{
					_statusDelegate("The server has started. " +
						"Please connect the client to "+
						_tlsServer.LocalEndpoint.ToString()+
						"\r\n");
				}
				
				// loop until the listener is stopped, which makes
				// AcceptTcpClient throw
				try
				{
					while (true)
					{
						// blocking call that waits for a client to connect
						client = _tlsServer.AcceptTcpClient();

						// take the folder to recv files to
						strRecvFolder = _RecvFolder;
						
						if (_statusDelegate != null)
						{
							_statusDelegate("The server has accepted the client\r\n");
						}

						// get the stream for the client
						n = client.GetStream();
						
						if (_statusDelegate != null)
						{
							_statusDelegate("The server has created the stream\r\n");
						}

						// create a background thread running StreamThread
						// and start it with the stream and the folder
						Thread newThread =
							new Thread(new ParameterizedThreadStart(StreamThread));
						newThread.IsBackground = true;

						List<object> objectList = new List<object>();
						objectList.Add(n);
						objectList.Add(strRecvFolder);
						
						newThread.Start(objectList);
					}
				}
				catch (SocketException)
				{
					// Loop until tcpListener is told to stop listening
					// This exception will get thrown when the server
					// is told to stop
				}
			}
			catch (Exception ex)
			{
				if (_ExceptionHandlerDelegate != null)
				{
					_ExceptionHandlerDelegate(ex);
				}
			}
		}

		/// <summary>
		/// Method to call to start listening for connections.
		/// Will start a thread to do the job.
		/// </summary>
		public void Listen(string pport)
		{
			try
			{			
				if (pport == "TaltetraFileTransfer")
				{
					// do not start listening again if we have
					// already started
					if (bListening)
					{
						return;
					}

					// start a thread to do the listening
					Thread newThread = new Thread(new ThreadStart(ListenThread));
					newThread.IsBackground = true;
					newThread.Start();
				}
			}
			catch (Exception ex)
			{
				if (_statusDelegate != null)
				{
					_statusDelegate(ex.Message+"\r\n");
				}
				if (_ExceptionHandlerDelegate != null)
				{
					_ExceptionHandlerDelegate(ex);
				}
			}
		}
	
	}
}
