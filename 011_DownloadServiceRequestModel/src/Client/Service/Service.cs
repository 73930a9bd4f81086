/*
 * Base for service clients. It holds the OAuth config, the download service base URL, the licence
 * key, the web check properties, and an optional proxy and client certificate. It builds the
 * request models and URIs that derived clients send. Each check-in and file model embeds a
 * CheckinLicenceRequestModel built from the same licence key and properties, and also carries the
 * client id and secret. ServiceWebProxy adds proxy credentials only when a user name is given.
 */
using System.Collections.Generic;
using DownloadService.RequestModel.Configuration;
using DownloadService.RequestModel.Models;
using System;
using System.Net;
using System.Security.Cryptography.X509Certificates;

namespace DownloadService.RequestModel.Client.Service
{
    public abstract class Service
    {
        #region Properties

        public string LicenceKey
        {
            get;
            private set;
        }

        public string DownloadServiceUrl
        {
            get;
            private set;
        }

        /// <summary>
        /// Settable at any time; DownloadClient reads it each time it builds a request.
        /// </summary>
        public ServiceWebProxy WebProxy
        {
            get;
            set;
        }

        public X509Certificate2 ClientCertificate
        {
            get;
            set;
        }

        /// <summary>
        /// Also read directly by DownloadClient to build its token client.
        /// </summary>
        protected OAuthConfig _oauthConfig;

        /// <summary>
        /// Null when the two-argument constructor is used; the built licence models then carry null
        /// properties and a null licence key.
        /// </summary>
        private Dictionary<string, string> _webCheckData;

        #endregion

        public Service(OAuthConfig conf, string downloadServiceUrl)
        {
            _oauthConfig = conf;
            DownloadServiceUrl = downloadServiceUrl;
        }

        public Service(OAuthConfig conf, string downloadServiceUrl, Dictionary<string, string> webCheckData, string licenceKey) : this(conf, downloadServiceUrl)
        {
            _webCheckData = webCheckData;
            LicenceKey = licenceKey;
        }

        protected CheckinRequestModel BuildCheckinRequestModel()
        {
            return new CheckinRequestModel
                       {
                           ClientId = _oauthConfig.ClientId,
                           ClientSecret = _oauthConfig.ClientSecret,
                           WebCheckRequestModel = BuildCheckinLicenceRequestModel()
                       };
        }

        protected FileListForVersionRequestModel BuildFileListForVersionRequestModel(int version)
        {
            return new FileListForVersionRequestModel
                {
                    ClientId = _oauthConfig.ClientId, 
                    ClientSecret = _oauthConfig.ClientSecret, 
                    Version = version,
                    CheckinRequestModel = BuildCheckinLicenceRequestModel()
                };
        }

        protected CheckinLicenceRequestModel BuildCheckinLicenceRequestModel()
        {
            // The dictionary is passed by reference, so changes the caller makes to it later
            // appear in the next request.
            return new CheckinLicenceRequestModel { LicenceKey = LicenceKey, Properties = _webCheckData };
        }

        protected DownloadFileRequestModel BuildDownloadFileRequestModel(int fileId)
        {
            return new DownloadFileRequestModel
                {
                    ClientId = _oauthConfig.ClientId, 
                    ClientSecret = _oauthConfig.ClientSecret, 
                    FileId = fileId, 
                    CheckinRequestModel = BuildCheckinLicenceRequestModel()
                };
        }

        protected Uri GetServiceUri(string service)
        {
            // Plain concatenation: a base ending in /svc and the path /api/download give
            // .../svc/api/download, and a base with a trailing slash would produce a double slash.
            return new Uri(string.Format(DownloadServiceUrl + "{0}", service));
        }
    }

    /// <summary>
    /// A WebProxy that takes host and port separately, with optional network credentials.
    /// </summary>
    public class ServiceWebProxy : WebProxy
    {
        public ServiceWebProxy(string proxyAddress, int proxyPort) : base(proxyAddress, proxyPort)
        {
            
        }

        public ServiceWebProxy(string proxyAddress, int proxyPort, string proxyUsername, string proxyPassword, string proxyDomain) : 
            this(proxyAddress, proxyPort)
        {
            // With an empty user name Credentials is left unset, so the proxy is used without
            // authentication.
            if (!proxyUsername.Equals(string.Empty))
            {
                Credentials = new NetworkCredential(proxyUsername, proxyPassword, proxyDomain);
            }
        }
    }
}
