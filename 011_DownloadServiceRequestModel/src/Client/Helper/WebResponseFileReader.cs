/*
 * Saves the body of a file-download response to disk under the name the server gives in its
 * Content-Disposition header. The two-argument constructor resolves the target path at once: it
 * checks that the response is an octet-stream with that header, strips any directory part from the
 * advertised name and joins it to the chosen folder. ReadData then copies the stream to that path
 * in 1 KB blocks and disposes the response, so a reader serves one response and one ReadData call.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;

namespace DownloadService.RequestModel.Client.Helper
{
    public class WebResponseFileReader
    {
        private WebResponse _webResponse;
        private string _responseFileNameAndPath;
        private string _fileLocationOnSystem;

        /// <summary>
        /// Leaves the target path unset; SetFileNameFromResponseHeader must succeed before
        /// ReadData, which needs a path for File.Create.
        /// </summary>
        public WebResponseFileReader(WebResponse response)
        {
            _webResponse = response;
            _fileLocationOnSystem = "";
        }

        public WebResponseFileReader(WebResponse response, string systemLocation)
        {
            _webResponse = response;
            _fileLocationOnSystem = systemLocation;
            SetFileNameFromResponseHeader();
        }

        public string ResponseFileNameAndPath { get { return _responseFileNameAndPath; } }

        public bool SetFileNameFromResponseHeader()
        {
            // A resolved name is kept; a failed attempt leaves the field null or empty, so a later
            // call tries again.
            if (!string.IsNullOrEmpty(_responseFileNameAndPath))
                return true;

            if (!ValidateWebResponseContent())
                return false;

            _responseFileNameAndPath = ReadFileNameFromResponseHeader();
            // A header that reduces to no usable file name fails without a path being combined.
            if (_responseFileNameAndPath.Equals(string.Empty))
                return false;

            // With an empty folder the bare name is returned, i.e. a path relative to the
            // process's current directory.
            _responseFileNameAndPath = Path.Combine(_fileLocationOnSystem, _responseFileNameAndPath);

            return true;
        }

        private string ReadFileNameFromResponseHeader()
        {
            // Every occurrence of the literal "attachment; filename=" and every double quote are
            // removed, so the header attachment; filename="a.zip" yields a.zip.
            string filename =  _webResponse.Headers[@"Content-Disposition"].Replace("attachment; filename=", 
                                                                                   string.Empty).Replace("\"", string.Empty);
            if (string.IsNullOrEmpty(filename))
                return string.Empty;

            // Keeping only the last path segment reduces a name such as "../x/a.zip" to a.zip, so
            // it is written inside the target folder.
            filename = Path.GetFileName(filename);
            if (string.IsNullOrEmpty(filename) || filename == "." || filename == "..")
                return string.Empty;

            return filename;
        }

        private bool ValidateWebResponseContent()
        {
            // The content type must equal the constant exactly, including case, so a value
            // carrying parameters such as a charset is rejected.
            if (!_webResponse.ContentType.Equals(Constants.ClientConstants.ContentTypeForDownloadFileResponse))
                return false;

            // Confirms the header exists before ReadFileNameFromResponseHeader indexes it; the key
            // match is ordinal.
            if (!_webResponse.Headers.AllKeys.Contains(Constants.ClientConstants.FileNameHeader))
                return false;

            return true;
        }

        public long ReadData()
        {
            long bytes = 0;

            Stream responseStream = null;
            FileStream localFileStream = null;

            try
            {
                responseStream = _webResponse.GetResponseStream();
                // File.Create overwrites any existing file of that name.
                localFileStream = File.Create(_responseFileNameAndPath);
                
                bytes = ReadDataFromResponseStreamToFileStream(responseStream, localFileStream);
                localFileStream.Close();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                // Runs on success and failure, closing the file handle and releasing the response
                // and its stream; the response cannot be read again afterwards.
                DisposingResources(localFileStream, responseStream);
            }

            return bytes;
        }

        private long ReadDataFromResponseStreamToFileStream(Stream responseStream, Stream localFileStream)
        {
            long bytes = 0;
            // Copies in 1024-byte blocks; e.g. reads of 1024, 1024, 452 and 0 bytes sum to 2500,
            // the final zero-length read ending the loop after a write of nothing.
            byte[] byteBuffer = new byte[1024];
            long bytesCount;
            do
            {
                // read from the response stream and write to local file stream
                bytesCount = responseStream.Read(byteBuffer, 0, byteBuffer.Length);
                localFileStream.Write(byteBuffer, 0, (int)bytesCount);
                bytes += bytesCount;

                // loop until we've reached the end of the response stream
                // a read count of 0 indicates we have reached the end
            }
            while (bytesCount > 0);

            return bytes;
        }

        private void DisposingResources(Stream localFileStream, Stream responseStream)
        {
            if (localFileStream != null)
                localFileStream.Dispose();

            if (_webResponse != null)
                _webResponse.Dispose();

            if (responseStream != null)
                responseStream.Dispose();
        }
    }
}
