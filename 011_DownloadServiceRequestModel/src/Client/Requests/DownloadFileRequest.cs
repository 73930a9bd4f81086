/*
 * Posts a JSON request model to the download service and either saves the returned file or reads a
 * file list. DownloadAndVerifyFile writes the serialised model as the request body, fetches the
 * response, saves it through WebResponseFileReader into FileLocationOnSystem, then has
 * DownloadedFileValidator check its length and, when a digest is given, its MD5; a file that fails
 * is deleted. Failures surface as a false result with the inherited Error, IsError and
 * PageNotFound set rather than as exceptions. The HttpWebRequest is created once by the base
 * constructor, so each instance supports one download or one listing.
 */
using DownloadService.RequestModel.Client.Helper;
using DownloadService.RequestModel.Client.Responses;
using DownloadService.RequestModel.Models;
using Newtonsoft.Json;
using System;
using System.IO;
using System.Linq;
using System.Net;

namespace DownloadService.RequestModel.Client.Requests
{
    public class DownloadFileRequest : ServiceRequest
    {
        private Uri uri;
        private string _fileLocationOnSystem;
        private string _fileNameAndPath;
        private long _fileLengthFromResponseHeader;
        private string _transferEncoding;

        public DownloadFileRequest(Uri uri)
            : base(uri)
        {
            _transferEncoding = "";
            this.uri = uri;
            // Sets POST and a JSON content type up front; the body has to be written after this
            // and before GetResponse.
            SetUpWebRequest("application/json");
        }

        public DownloadFileRequest(Uri uri, string fileLoationOnSystem)
            : this(uri)
        {
            FileLocationOnSystem = fileLoationOnSystem;
        }

        public string FileLocationOnSystem
        {
            get { return _fileLocationOnSystem; }
            set
            {
                _fileLocationOnSystem = value;
            }
        }

        public string FileName
        {
            get { return Path.GetFileName(_fileNameAndPath); }
        }


        public bool DownloadAndVerifyFile(DownloadFileRequestModel model, string expectedMD5)
        {
            try
            {
                return TryDownloadAndVerifyFile(model, expectedMD5);
            }
            catch (Exception ex)
            {
                // Exceptions anywhere in the download, including network, file and hashing
                // failures, are turned into error state and false.
                return RaiseWebException(ex);
            }
        }

        private bool TryDownloadAndVerifyFile(DownloadFileRequestModel model, string expectedMD5)
        {
            // A null model or a failure writing the body stops before any response is requested; a
            // write failure has already set PageNotFound and Error.
            if (model == null || !InitialiseDownloadFileRequest(model))
                return false;

            return GetAndVerifyFile(expectedMD5);
        }

        private bool GetAndVerifyFile(string expectedMD5)
        {
            // The byte count tallied while copying, not the size on disk, is what the validator
            // compares against Content-Length.
            long downloaded_file_length = GetFile();

            var file_validator =
                new DownloadedFileValidator(_fileNameAndPath, _fileLengthFromResponseHeader, _transferEncoding);

            if (!file_validator.CheckDownloadedFile(downloaded_file_length, expectedMD5))
            {
                Error = file_validator.Error;
                // A rejected file is deleted after its error message has been copied to this
                // request.
                CleanUpDownloadedFile();
                return false;
            }
            return true;
        }

        private bool InitialiseDownloadFileRequest(DownloadFileRequestModel model)
        {
            string data = JsonConvert.SerializeObject(model);
            return AddDataToWebRequest(data);
        }

        private void CleanUpDownloadedFile()
        {
            if (File.Exists(_fileNameAndPath))
                File.Delete(_fileNameAndPath);
        }

        public long GetFile()
        {
            // Returns 0 without reading when the response is not HTTP; a non-success status makes
            // GetResponse throw a WebException instead.
            HttpWebResponse httpWebResponse = webRequest.GetResponse() as HttpWebResponse;
            if (httpWebResponse == null)
                return 0;
            ReadFileLengthFromResponseHeader(httpWebResponse);

            // The reader resolves the target path in its constructor; if the response is not an
            // octet-stream with Content-Disposition the path stays null and ReadData's File.Create
            // throws.
            var response_file_reader = new WebResponseFileReader(httpWebResponse, _fileLocationOnSystem);

            _fileNameAndPath = response_file_reader.ResponseFileNameAndPath;
            return response_file_reader.ReadData();
        }

        private void ReadFileLengthFromResponseHeader(HttpWebResponse webResponse)
        {
            _fileLengthFromResponseHeader = webResponse.ContentLength;
            // GetValues returns null when the header is absent, so a missing Transfer-Encoding
            // becomes an empty string, not null, which the validator needs before it calls
            // ToLower.
            _transferEncoding = (webResponse.Headers.GetValues("Transfer-Encoding") ?? new string[0]).FirstOrDefault() ?? "";
        }

        public FileListForVersionResponseModel ListFiles(FileListForVersionRequestModel model)
        {
            // Returns null for a null model, a failed body write or any exception while fetching
            // or converting the response; the latter two also set Error.
            if (model == null)
                return null;

            string json_data = JsonConvert.SerializeObject(model);
            if (!AddDataToWebRequest(json_data))
                return null;
            try
            {
                ResponseObject = new ServiceResponse(ReadWebResponseAsString());
                return ResponseObject.ConstructResponse<FileListForVersionResponseModel>();
            }
            catch (Exception e)
            {
                RaiseWebException(e);
                return null;
            }
        }
    }
}
