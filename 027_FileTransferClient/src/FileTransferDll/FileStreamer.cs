/*
 * Moves one file over a NetworkStream as a short text header followed by raw bytes. SendFile
 * writes the file name, an ESC (0x1B) byte, the length in decimal and another ESC, then the
 * contents in 8 KB chunks. RecvFile reads chunks, parses the header through GetFileDetails, which
 * also opens the output file, and writes every byte after the header to disk. Both methods close
 * the network stream when they finish, and the receiver takes a zero-byte read as the end of the
 * file. Progress goes out through the three delegates, and the abort flag can stop either loop
 * between chunks.
 */
using System;
using System.Text;
using System.IO;
using System.Net.Sockets;

namespace FileTransferDll
{
	public delegate void BytesProcessedDelegate(long iBytes);
	public delegate void FileProcessedDelegate(long iSize);
	public delegate void FileSizeDelegate(long iSize);

	public enum FileDirection
	{
		NONE = 0,
		SEND = 1,
		RECV = 2
	}

	public class FileStreamer
	{
		FileStream _FileStream;
		string _strDirectory;
		string _strFileName;
		string _strFileSize;
		long _iFileSize;
		bool _bFileSizeFound;
		
		private NetworkStream _networkStream;
		public NetworkStream TheNetworkStream
		{
			get
			{
				return _networkStream;
			}
			set
			{
				_networkStream = value;
			}
		}
		
		private FileSizeDelegate _fileSizeDelegate;
		public FileSizeDelegate TheFileSizeDelegate
		{
			get
			{
				return _fileSizeDelegate;
			}
			set
			{
				// Assigning through this setter adds to any existing handler instead of replacing
				// it, so = and += both append; the other two delegate setters behave the same way.
				_fileSizeDelegate += value;
			}
		}

		private BytesProcessedDelegate _bytesProcessedDelegate;
		public BytesProcessedDelegate TheBytesProcessedDelegate
		{
			get
			{
				return _bytesProcessedDelegate;
			}
			set
			{
				_bytesProcessedDelegate += value;
			}
		}

		private FileProcessedDelegate _fileProcessedDelegate;
		public FileProcessedDelegate TheFileProcessedDelegate
		{
			get
			{
				return _fileProcessedDelegate;
			}
			set
			{
				_fileProcessedDelegate += value;
			}
		}
		
		public FileStreamer(NetworkStream ns)
		{
			_networkStream = ns;
		}

		int _packetSize = (8*1024);
		/// <summary>
		/// Checked between chunks in both loops; volatile makes a value set from another thread, as
		/// Server.Stop does, visible here.
		/// </summary>
		public volatile bool abort = false;

		public void SendFile(string fileName, string strFileNameToSaveAs)
		{
			_strFileName = fileName;
			try
			{
                _FileStream = new FileStream(_strFileName, FileMode.Open, FileAccess.Read);
				BinaryReader br = new BinaryReader(_FileStream);

                // get the filename out of the full path
				FileInfo info = new FileInfo(_strFileName);
				string fileNameToStream = info.Name;
				// A non-empty save-as name that differs from the local name replaces it, cut down
				// to its file-name part so no directory path is sent.
				if (fileNameToStream != strFileNameToSaveAs &&
					strFileNameToSaveAs != "")
				{
					strFileNameToSaveAs = System.IO.Path.GetFileName(strFileNameToSaveAs);
					fileNameToStream = strFileNameToSaveAs;
				}

                // Send file name
				// Send \x1B (escape char) to mark end of file name
				// Send file size
				// Send \x1B (escape char) to mark end of file size
				string strToSend = fileNameToStream;
				// For a 12-byte file a.txt the header is a.txt, ESC, 12, ESC, which the receiver
				// splits apart at the two ESC bytes.
				strToSend += (char)0x1B;
				strToSend += (info.Length);
				strToSend += (char)0x1B;

				byte[] sendBuffer = new byte[_packetSize];
				sendBuffer = Encoding.UTF8.GetBytes(strToSend.ToString().ToCharArray());

                // write the data out to the network stream 
				_networkStream.Write(sendBuffer, 0, sendBuffer.Length);

				// Announces the full length before any data is sent, so a progress total is known
				// up front.
				if (_fileSizeDelegate != null)
				{
					_fileSizeDelegate(info.Length);
				}

                // read file and write it to outbound stream 
				int iBytesRead = 0;
				byte[] bytes = new byte[_packetSize];

				if (abort)
				{
					return;
				}
				
				long iBytesProcessed = 0;
				while ((iBytesRead = _FileStream.Read(bytes, 0, bytes.Length)) > 0)
				{
					if (abort)
					{
						return;
					}
					iBytesProcessed += iBytesRead;
					_networkStream.Write(bytes, 0, iBytesRead);

					// Progress is reported in batches over 100000 bytes: with full 8192-byte
					// reads, 12 reads give only 98304, so the first report comes after 13 reads at
					// 106496.
					if (iBytesProcessed > 100000)
					{
						if (_bytesProcessedDelegate != null)
						{
							_bytesProcessedDelegate(iBytesProcessed);
						}
						iBytesProcessed = 0;
					}

				}
				// Sends the remainder below the threshold so the reported amounts add up to the
				// file length.
				if (iBytesProcessed > 0)
				{
					if (_bytesProcessedDelegate != null)
					{
						_bytesProcessedDelegate(iBytesProcessed);
					}
					iBytesProcessed = 0;
				}

				// Lets the owner take this file's length back out of its running totals; RecvFile
				// makes no matching call.
				if (_fileProcessedDelegate != null)
				{
					_fileProcessedDelegate(info.Length);
				}

                // Close filestream 
                _FileStream.Close();
			}
			finally
			{
                // Close filestream 
				if (_FileStream != null)
				{
					_FileStream.Close();
				}

                // Close network stream
                if (_networkStream != null)
                {
                    // Closing the network stream ends the connection, which makes the receiver's
                    // Read return 0 so it finishes.
                    _networkStream.Close();
                }
			}
		}

		public string RecvFile(string directory)
		{

			// The directory is joined to the file name by plain concatenation, so it needs a
			// trailing separator for the file to land inside it.
			_strDirectory = directory;
			try
			{
				bool bFilenameFound = false;

				byte[] bytes = new byte[_packetSize];
				
				long iBytesProcessed = 0;

				// Runs until Read returns 0, which happens once the sender closes its side.
				while (true)
				{
					if (abort)
					{
						// An abort returns null instead of a path, and the finally block still
						// closes both streams.
						return null;
					}

					int iBytesProcessedThisTime = 0;
					int iBytesRecvd = _networkStream.Read(bytes, 0, bytes.Length);
					
					if (iBytesRecvd > 0)
					{
						if (bFilenameFound == false)
						{
							// The header can be split across reads: the name is parsed here, and
							// if the size's closing ESC has not arrived yet, later reads continue
							// it through GetFileSizeFromStream using the flag GetFileDetails left
							// set.
							bFilenameFound = GetFileDetails(bytes, iBytesRecvd, ref iBytesProcessedThisTime);
						}
						else if (_bFileSizeFound == false)
						{
							_bFileSizeFound = GetFileSizeFromStream(bytes, iBytesRecvd, ref iBytesProcessedThisTime);
						}

						// Whatever follows the header in this read is file data; after the header,
						// each read is written whole because the offset stays 0.
						int iBytesLeft = iBytesRecvd - iBytesProcessedThisTime;
						
						_FileStream.Write(bytes, iBytesProcessedThisTime, iBytesLeft);	

						iBytesProcessed += iBytesLeft;

						if (iBytesProcessed > 100000)
						{
							if (_bytesProcessedDelegate != null)
							{
								_bytesProcessedDelegate(iBytesProcessed);
							}
							iBytesProcessed = 0;
						}

					}
					else
					{
						// nothing left to recv
						break;
					}
				}

				if (iBytesProcessed > 0)
				{
					if (_bytesProcessedDelegate != null)
					{
						_bytesProcessedDelegate(iBytesProcessed);
					}
					iBytesProcessed = 0;
				}
			}
			finally
			{
				// Close filestream 
				if (_FileStream != null)
				{
					_FileStream.Close();
				}

				// Close network stream
				if (_networkStream != null)
				{
					_networkStream.Close();
				}
			}

			return _strDirectory + _strFileName;
		}
		
		// gets the file name and file size
		// from stream to get ready to receive
		private bool GetFileDetails(byte[] bytes, int iBytesRecvd, ref int iBytesProcessed)
		{
			bool bFilenameRecvd = false;
			bool bFileDetailsFound = false;

			// Example: for a.txt ESC 12 ESC, the first loop stops at index 5 with a count of 5,
			// skipping the ESC makes it 6, the size loop reads indexes 6 and 7 and stops at the
			// ESC at 8, and the final step leaves 9, where file data starts.
			iBytesProcessed = 0;

			// find the filename
			for (int i = 0; i < iBytesRecvd; i++)
			{
				if (bytes[i] == 0x1B)
				{
					// stop processing, start writing to file
					break;
				}

				iBytesProcessed++;
			}
			byte[] bytesFileName = new byte[iBytesProcessed];
			for (int i = 0; i < iBytesProcessed; i++)
			{
				bytesFileName[i] = bytes[i];
			}
			// Decoded as UTF-8 to match the sender, then cut to its file-name part.
			_strFileName = GetLocalFileName(Encoding.UTF8.GetString(bytesFileName));

			if (_strFileName.Length > 0)
			{
				bFilenameRecvd = true;
			}

			// we've got the filename, open the file
			if (bFilenameRecvd)
			{
				// create the directory if it doesn't exist
				if (!Directory.Exists(_strDirectory))
				{
					Directory.CreateDirectory(_strDirectory);
				}

				// The file is created or truncated and opened with ReadWrite sharing, so others
				// can read it while it grows.
				_FileStream = new FileStream(_strDirectory + _strFileName,
						FileMode.Create, FileAccess.Write, FileShare.ReadWrite);
			}
			
			iBytesProcessed++;  // move past the 1B

			int iFileSizeStart = iBytesProcessed;
			// find the file size
			for (int i = iBytesProcessed; i < iBytesRecvd; i++)
			{
				if (bytes[i] == 0x1B)
				{
					bFileDetailsFound = true;
					break;
				}
				iBytesProcessed++;
			}
			byte[] bytesFileSize = new byte[iBytesProcessed - iFileSizeStart];
			for (int i = 0; i < (iBytesProcessed - iFileSizeStart); i++)
			{
				bytesFileSize[i] = bytes[i + iFileSizeStart];
			}
			// If the second ESC is not in this buffer, the partial digits stay in _strFileSize for
			// GetFileSizeFromStream to extend.
			_strFileSize = Encoding.UTF8.GetString(bytesFileSize);
			
			if (bFileDetailsFound)
			{
				// Convert.ToInt64 throws a FormatException if the text is not a valid integer,
				// which ends the receive.
				_iFileSize = Convert.ToInt64(_strFileSize);
				
				if (_fileSizeDelegate != null)
				{
					_fileSizeDelegate(_iFileSize);
				}
			}

			if (bFileDetailsFound)
			{
				iBytesProcessed++;  // move past the 1B for the file size
			}
			_bFileSizeFound = bFileDetailsFound;

			// True once a name was read or the size completed, which tells RecvFile to stop
			// calling this method.
			return bFilenameRecvd || bFileDetailsFound;
		}


		private bool GetFileNameFromStream(byte[] bytes, int iBytesRecvd, ref int iBytesProcessed)
		{
			bool bFilenameRecvd = false;
			
			iBytesProcessed = 0;

			// find the filename
			for (int i = 0; i < iBytesRecvd; i++)
			{
				if (bytes[i] == 0x1B)
				{
					// stop processing, start writing to file
					bFilenameRecvd = true;
					break;
				}
				
				iBytesProcessed++;
			}
			byte[] bytesFileName = new byte[iBytesProcessed];
			for (int i = 0; i < iBytesProcessed; i++)
			{
				bytesFileName[i] = bytes[i];
			}
			_strFileName = GetLocalFileName(Encoding.UTF8.GetString(bytesFileName));

			if (_strFileName.Length > 0)
			{
				bFilenameRecvd = true;
			}

			// we've got the filename, open the file
			if (bFilenameRecvd)
			{
				// create the directory if it doesn't exist
				if (!Directory.Exists(_strDirectory))
				{
					Directory.CreateDirectory(_strDirectory);
				}

				_FileStream = new FileStream(_strDirectory + _strFileName,
						FileMode.Create, FileAccess.Write, FileShare.ReadWrite);
			}

			return bFilenameRecvd;
		}

		// reduces a received name to its plain file name part
		private static string GetLocalFileName(string name)
		{
			// Path.GetFileName drops everything up to the last directory separator, and . or ..
			// become empty, which callers treat as no name received.
			string strName = Path.GetFileName(name);
			if (strName == "." || strName == "..")
			{
				return "";
			}
			return strName;
		}

		// once we have the full filename,
		// get the file size
		private bool GetFileSizeFromStream(byte[] bytes, int iBytesRecvd, ref int iBytesProcessed)
		{
			bool bFileDetailsFound = false;

			// Starts at the caller's offset, 0 from RecvFile because the rest of the size begins
			// the new read, and ends just past the ESC so the following bytes are written as file
			// data.
			for (int i = iBytesProcessed; i < iBytesRecvd; i++)
			{
				iBytesProcessed++;
				if (bytes[i] == 0x1B)
				{
					bFileDetailsFound = true;
					break;
				}

				// Each byte is taken as one character, which works for the ASCII digits the sender
				// writes.
				_strFileSize += (char)bytes[i];
			}
			
			if (bFileDetailsFound)
			{
				_iFileSize = Convert.ToInt64(_strFileSize);
				
				if (_fileSizeDelegate != null)
				{
					_fileSizeDelegate(_iFileSize);
				}
			}

			return bFileDetailsFound;
		}

	}
}
