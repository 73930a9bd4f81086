/*
 * Base for HTTP requests: wraps one HttpWebRequest created from the URI and exposes setters for
 * method, headers, proxy and client certificate that act on it directly. These must be applied
 * before a subclass writes the body or requests the response.
 */
using System;
using System.Linq;
using System.Net;
using System.Security.Cryptography.X509Certificates;

namespace DownloadService.RequestModel.Client.Requests
{
    public abstract class Request
    {
        protected HttpWebRequest webRequest;
        /// <summary>
        /// POST unless changed; it reaches the HttpWebRequest only through the Method setter or
        /// SetUpWebRequest.
        /// </summary>
        private string _method = @"POST";

        public Request(Uri uri)
        {
            webRequest = (HttpWebRequest)WebRequest.Create(uri);
        }

        public string Method
        {
            get { return _method; }
            set
            {
                // Values other than GET or POST, in any case, are silently ignored; the value is
                // stored as given, so "get" stays lowercase.
                if (value.ToUpper() == "GET" || value.ToUpper() == "POST")
                {
                    _method = value;
                    webRequest.Method = value;
                }
            }
        }

        public void AddKeyValueToHeader(string key, string value)
        {
            // Empty keys are skipped; adding a key that is already present appends the value to
            // the existing header.
            if (key.Equals(string.Empty))
                return;
            webRequest.Headers.Add(key, value);
        }

        public bool ContainKey(string key)
        {
            return webRequest.Headers.AllKeys.Contains(key);
        }

        public int HeaderCount()
        {
            return webRequest.Headers.Count;
        }

        protected void SetUpWebRequest(string contentType)
        {
            webRequest.Method = _method;
            webRequest.ContentType = contentType;
        }
        
        public void SetWebProxy(WebProxy proxy)
        {
            webRequest.Proxy = proxy;
        }

        public void SetSSLClientCertificate(X509Certificate2 cert)
        {
            if (cert == null)
                return;
            // A null certificate is ignored, leaving the request without a client certificate.
            webRequest.ClientCertificates.Add(cert);
        }
    }
}
