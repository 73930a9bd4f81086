/*
 * Decides whether a saved download is complete and intact. First the byte count copied must equal
 * the response's Content-Length, unless the response was chunked without one; then, if an expected
 * digest is supplied, the file's MD5 must match. The first failing check stops the rest and leaves
 * a readable message in Error for the caller to copy.
 */
using DownloadService.RequestModel.Client.Helper;
using System.IO;

namespace DownloadService.RequestModel.Client.Requests
{
    public class DownloadedFileValidator
    {
        private readonly long _fileLengthFromResponseHeader;
        private readonly string _fileNameAndPath;
        private readonly string _transferEncoding;
        private readonly string _filename;

        public DownloadedFileValidator(string fileNameAndPath, long fileLengthFromResponseHeader, string transferEncoding)
        {
            Error = "";
            _fileLengthFromResponseHeader = fileLengthFromResponseHeader;
            _fileNameAndPath = fileNameAndPath;
            _transferEncoding = transferEncoding;
            _filename = Path.GetFileName(_fileNameAndPath);
        }

        public string Error { get; set; }

        public bool CheckDownloadedFile(long downloadedFileLength, string expectedMd5)
        {
            if (!CheckDownloadedFileLength(downloadedFileLength))
                return false;

            // A null digest means the file is checked by length only.
            if (expectedMd5 == null)
                return true;

            return CheckDownloadedFileMd5(expectedMd5);
        }

        private bool CheckDownloadedFileMd5(string expectedMd5)
        {
            // FileMD5Checker throws FileNotFoundException if the file has gone; that exception is
            // not caught here.
            var download_checker = new FileMD5Checker(_fileNameAndPath, expectedMd5);
            if (download_checker.IsValid())
                return true;
            Error = string.Format("Invalid/corrupt download (MD5 check failed) for file : {0}", _filename);
            return false;
        }

        private bool CheckDownloadedFileLength(long downloadedFileLength)
        {
            if (IsNoFileLengthExpectedFromResponseHeader())
                return true;

            if (downloadedFileLength == _fileLengthFromResponseHeader)
                return true;

            // E.g. Content-Length 5000 with 4096 bytes copied fails with both numbers in the
            // message.
            Error = string.Format("Incomplete download for {0}, expected length {1}, Got length {2}",
                                  _filename, _fileLengthFromResponseHeader, downloadedFileLength);

            return false;
        }

        private bool IsNoFileLengthExpectedFromResponseHeader()
        {
            // Only a chunked response without Content-Length (-1) is exempt; a non-chunked
            // response lacking Content-Length still compares against -1 and fails. The encoding
            // comparison ignores case.
            return _transferEncoding.ToLower() == "chunked" && _fileLengthFromResponseHeader == -1;
        }
    }
}
