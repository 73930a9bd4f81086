using System;
using System.Collections.Generic;
using DownloadService.RequestModel.Client.Helper;
using DownloadService.RequestModel.Client.Requests;
using DownloadService.RequestModel.Client.Responses;
using DownloadService.RequestModel.Client.Security.OpenAuthentication.Request;
using DownloadService.RequestModel.Configuration;
using DownloadService.RequestModel.Models;
using System.Net;
using Newtonsoft.Json;
using System.Security.Cryptography.X509Certificates;

namespace DownloadService.RequestModel.Client.Service
{
    /// <summary>
    /// Provides simple to use methods for using the server download service
    /// </summary>
    public class DownloadClient : Service
    {
        public string Error
        {
            get; 
            private set;
        }

        /// <summary>
        /// Constructor requiring OAuth configuration details set in the Licencing Server
        /// </summary>
        /// <param name="conf"></param>
        /// <param name="downloadServiceUrl"></param>
        public DownloadClient(OAuthConfig conf, string downloadServiceUrl)
            : base(conf, downloadServiceUrl)
        {
        }

        /// <summary>
        /// Constructor requiring OAuth configuration details as well as Webcheck preperties to be passed to the Licencing Server
        /// </summary>
        /// <param name="conf"></param>
        /// <param name="downloadServiceUrl"></param>
        /// <param name="webCheckData"></param>
        /// <param name="licenceKey"></param>
        public DownloadClient(OAuthConfig conf, string downloadServiceUrl, Dictionary<string, string> webCheckData, string licenceKey)
            : base(conf, downloadServiceUrl, webCheckData, licenceKey)
        {
        }

        

        /// <summary>
        /// Applies a webcheck using the registered Webcheck properties as well as OAuth configuration and returns the response as JSON.
        /// </summary>
        /// <returns></returns>
        public string ApplyWebCheckAndGetResponseViaDownloadService()
        {
            var request = new CheckinRequest(GetServiceUri("/licence/checkin"));
            request.SetWebProxy(WebProxy);
            request.SetSSLClientCertificate(ClientCertificate);
            string response = request.Checkin(BuildCheckinRequestModel());
            Error = request.Error;
            return response;
        }

        private CheckinLicenceResponseModel ApplyWebCheckAndGetResponseModel(string v1FingerPrint = null)
        {
            var tokenResponse = GetAccessTokenFromLicencingServer(v1FingerPrint);
            if (!IsValidToken(tokenResponse))
            {
                Error = tokenResponse.HttpErrorReason;
                return null;
            }
            var response = ApplyWebCheckAndGetResponse(tokenResponse);
            return response;
        }

        public string ApplyWebCheckAndGetResponse(string v1FingerPrint)
        {
            var response = ApplyWebCheckAndGetResponseModel(v1FingerPrint);
            if (response == null)
            {
                return string.Empty;
            }
            return JsonConvert.SerializeObject(response);
        }

        public string ApplyWebCheckAndGetSSLCertificate()
        {
            var response = ApplyWebCheckAndGetResponseModel();
            if (response == null || response.Licence == null || response.Licence.Properties == null
                || !response.Licence.Properties.ContainsKey("ServerCertificate"))
            {
                return string.Empty;
            }
            return response.Licence.Properties["ServerCertificate"];
        }

        private CheckinLicenceResponseModel ApplyWebCheckAndGetResponse(TokenResponse tokenResponse)
        {
            var request = new CheckinRequest(GetLicensingUri("/api/webcheck"));
            request.SetWebProxy(WebProxy);
            CheckinLicenceResponseModel response = request.CheckinWithToken(tokenResponse.AccessToken, BuildCheckinLicenceRequestModel());
            Error = request.Error;
            return response;
        }

        private TokenResponse GetAccessTokenFromLicencingServer(string v1FingerPrint)
        {
            var oauthClient = new OAuth2Client(GetLicensingUri("/oauth/token"), this._oauthConfig, v1FingerPrint);
            oauthClient.SetWebProxy(WebProxy);
            return oauthClient.RequestClientCredentials();
        }

        /// <summary>
        /// Performs the download request for a particular file identified by fileId in safe mode. 
        /// The licence check-in details are sent with the download request and the downloaded file is verified against the expected MD5 checksum.
        /// </summary>
        /// <param name="fileId"></param>
        /// <param name="fileLocationOnSystem"></param>
        /// <param name="expectedMD5"></param>
        /// <returns></returns>
        public bool GetFileFromDownloadService(int fileId, string fileLocationOnSystem, string expectedMD5)
        {
            var request = new DownloadFileRequest(GetServiceUri("/api/download"), fileLocationOnSystem);
            request.SetWebProxy(WebProxy);
            request.SetSSLClientCertificate(ClientCertificate);
            bool result = request.DownloadAndVerifyFile(BuildDownloadFileRequestModel(fileId), expectedMD5);
            Error = request.Error;
            return result;
        }

        /// <summary>
        /// List of files for a particular version.
        /// The licence check-in details are sent with the request and the licenced files available to the client are returned, grouped by build version
        /// </summary>
        /// <param name="version"></param>
        /// <returns></returns>
        public FileListForVersionResponseModel ListFilesFromDownloadService(int version)
        {
            var request = new DownloadFileRequest(GetServiceUri("/licence/versions"));
            request.SetWebProxy(WebProxy);
            request.SetSSLClientCertificate(ClientCertificate);
            FileListForVersionResponseModel result = request.ListFiles(BuildFileListForVersionRequestModel(version));
            Error = request.Error;
            return result;
        }

        public List<FileModel> GetFilesForVersion(IEnumerable<VersionModel> versions, int versionNumber)
        {
            List<FileModel> files = new List<FileModel>();
            foreach (var version in versions)
            {
                foreach (var file in version.Files)
                {
                    if (file.VersionNumber == versionNumber)
                    {
                        files.Add(file);
                    }
                }
            }
            return files;
        }

        public string GetWebpage(string pageUrl)
        {
            try
            {
                var client = new System.Net.WebClient();
                return client.DownloadString(pageUrl);
            }
            catch (System.Exception)
            {
                return string.Empty;
            }
        }

        public string GetWebPageWithProxy(string pageUrl)
        {
            try
            {
                var client = new System.Net.WebClient();
                client.Proxy = WebProxy;
                return client.DownloadString(pageUrl);
            }
            catch (System.Exception)
            {
                return GetWebpage(pageUrl);
            }
        }

        public bool DownloadFile(FileModel file, string destinationFolder, string expectedMD5)
        {
            var tryCount = 3;
            var fileDownloaded = false;
            while (!fileDownloaded && tryCount > 0)
            {
                fileDownloaded = GetFileFromDownloadService(file.FileId, destinationFolder, expectedMD5);
                tryCount--;
            }
            return fileDownloaded;
        }

        protected Uri GetLicensingUri(string service)
        {
            return new Uri(Utility.GetLicenceServerUrl() + service);
        }

        protected bool IsValidToken(TokenResponse accessToken)
        {
            if (accessToken == null || string.IsNullOrEmpty(accessToken.AccessToken))
            {
                return false;
            }
            Error = accessToken.TokenError;
            return (accessToken.IsHttpError || !accessToken.IsValidJson) ? false : true;
        }
    }
}
