/// The file client class.
/// This is the main class that the calling C# code will use
///

using System;
using System.Net.Sockets;
using System.Threading;
using FileTransferDll;

namespace FileTransferClient
{
	public delegate void StatusDelegate(string text);
	public delegate void FileCompleteDelegate(string filename);
	public delegate void ProgressDelegate(long current, long target);

	/// <summary>
	/// Connection file stream. Used to connect to a server app and send and recv files.
	/// Uses an event (delegate) to tell the calling app that we have completed transfering
	/// the file.
	/// </summary>
	public class Client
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

		private TcpClient _tcpClient;
		private Thread _thrRecv;
		private string _strFileNameForServer = "";

		/// Constructor
		public Client () 
		{
		}

        /// <summary>
        /// a bool indicating whether or not we are connected
        /// </summary>
		public bool IsConnected 
		{
			get { if (_tcpClient == null) { return false; }
				return _tcpClient.Connected; }
		}

		/// the delegate that works as an event
		private FileCompleteDelegate _filecomplete;
		public FileCompleteDelegate TheFileCompleteDelegate 
		{
			set { _filecomplete += value; }
			get { return _filecomplete; }
		}

		/// the delegate that works as an event
		private StatusDelegate _statusDelegate;
		public StatusDelegate TheStatusDelegate
		{
			set { _statusDelegate += value; }
			get { return _statusDelegate; }
		}

		/// the delegate that works as an event
		private ProgressDelegate _progressDelegate;
		public ProgressDelegate TheProgressDelegate
		{
			set { _progressDelegate += value; }
			get { return _progressDelegate; }
		}

        /// <summary>
        /// file to send
        /// </summary>
		string _strFileName;
		public string FileName
		{
			get { return _strFileName; }
			set { _strFileName = value; }
		}

		/// <summary>
		/// file name that the server should save as
		/// </summary>
		public string FileNameForServer
		{
			get { return _strFileNameForServer; }
			set { _strFileNameForServer = value; }
		}

		/// <summary>
		/// folder to recv the file into
		/// </summary>
		string _RecvFolder;
		public string RecvFolder
		{
			get { return _RecvFolder; }
			set	{ _RecvFolder = value; }
		}

		/// IP of server
		string _strRemoteIP = "1.1.1.1";
		public string RemoteIP
		{
			get { return _strRemoteIP; }
			set { _strRemoteIP = value; }
		}

		/// Port of server
		int _iRemotePort;
		public int RemotePort
		{
			get { return _iRemotePort; }
			set	{ _iRemotePort = value; }
		}
		
		/// number of bytes that we have processed in stream handling
		private long _iProgressBytesProcessed;
		/// number of bytes that we have planned to process
		private long _iProgressBytesTotal;

		/// <summary>
		/// Disconnect method clean up some resources.
		/// </summary>
		public void Disconnect()
		{
			try
			{
				if (_tcpClient != null)
				{
					_tcpClient.Close();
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
		/// Connect to a server with those details and start
		/// a thread that receives from it
		/// </summary>
		public void Connect()
		{
			_tcpClient = new TcpClient();
			try
			{
				// this call blocks until connection has been made
				_tcpClient.Connect(_strRemoteIP, _iRemotePort);
				if (_statusDelegate != null)
				{
					_statusDelegate("Successfully connected to server\r\n");
				}

				// create a new thread which starts listening for data
				_thrRecv = new Thread(new ThreadStart(Recv));
				_thrRecv.IsBackground = true;
				_thrRecv.Start();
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
		private void StreamProgressHandler(long bytesProcessed)
		{
			try
			{
				_iProgressBytesProcessed += bytesProcessed;
				if (_progressDelegate != null)
				{
					_progressDelegate(_iProgressBytesProcessed, _iProgressBytesTotal);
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
		private void TotalFileSizeHandler(long iSize)
		{
			_iProgressBytesTotal += iSize;
		}

		/// <summary>
		/// handler to use once a file has been processed
		/// pulls the total size back to not include this file any more
		/// </summary>
		/// <param name="iSize">the filesize that we should decrease the total filsize by</param>
		private void FileProcessedHandler(long iSize)
		{
			// remove it from the total bytes
			_iProgressBytesTotal -= iSize;
			_iProgressBytesProcessed -= iSize;
		}

		/// <summary>
		/// Receive a file from the connection's network stream
		/// </summary>
		public void Recv()
		{
			FileStreamer stream = null;
			NetworkStream n = null;
			
			try
			{
				// get the connection's network stream
				n = _tcpClient.GetStream();

				stream = new FileStreamer(n);
				
				stream.TheFileSizeDelegate += new FileSizeDelegate(TotalFileSizeHandler);
				stream.TheBytesProcessedDelegate += new BytesProcessedDelegate(StreamProgressHandler);
				stream.TheFileProcessedDelegate = new FileProcessedDelegate(FileProcessedHandler);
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
				return;
			}

			// we will not be here unless we are connected because we
			// can't spin off a thread until we are connected	
			if (n == null)
			{
				return;
			}

			try
			{
				// return the file name that was saved
				string strFilename = stream.RecvFile(_RecvFolder);
				if (_statusDelegate != null)
				{
					_statusDelegate(_strFileName + "\r\nrecv complete\r\n");
				}

				if (_filecomplete != null)
				{
					_filecomplete(strFilename);
				}
			}
			catch (System.IO.IOException)
			{
				// silent failing
				// this happens when the other party disconnects
				// or we are disconnecting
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
		/// Method to spin off a thread to send the file.
		/// </summary>
		/// <param name="param">the NetworkStream to send the file to</param>
		private void SendThread(object param)
		{
			try
			{
				FileStreamer stream = new FileStreamer((NetworkStream)param);
				stream.TheFileSizeDelegate += new FileSizeDelegate(TotalFileSizeHandler);
				stream.TheBytesProcessedDelegate += new BytesProcessedDelegate(StreamProgressHandler);
				stream.TheFileProcessedDelegate = new FileProcessedDelegate(FileProcessedHandler);

				// send the file and the file name that the server should
				// save it as
				stream.SendFile(_strFileName, _strFileNameForServer);
				if (_statusDelegate != null)
				{
					_statusDelegate(_strFileName + "\r\nsend complete\r\n");	
				}
				
				if (_filecomplete != null)
				{
					_filecomplete(_strFileName);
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
		/// Send the file across the wire to the server. Does it
		/// in a thread to allow the calling app to continue processing
		/// </summary>
		public void Send()
		{
            try
            {
                NetworkStream ns = _tcpClient.GetStream();

                Thread newThread =
                    new Thread(new ParameterizedThreadStart(SendThread));
                newThread.IsBackground = true;
                newThread.Start(ns);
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
		/// once we are done sending, disconnect and clean up the streams
		/// </summary>
		public void Cleanup()
		{
			try
            {
                if (_tcpClient != null)
                {
                    try
                    {
                        // first the tcpClient's network stream
                        _tcpClient.GetStream().Close();

                        // now close the tcp client itself
                        _tcpClient.Close();
                    }
                    catch
                    {
                        // silent exception. we don't need to see them because it just
                        // means that the tcpClient's network stream has already been
                        // closed
                    }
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
	}

}
