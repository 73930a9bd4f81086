/*
 * Adds error tracking and body and response handling to Request for calls to the service.
 * Subclasses write a UTF-8 body with AddDataToWebRequest, read the reply with
 * ReadWebResponseAsString, and route failures through RaiseError, RaisePageNotFoundError or
 * RaiseWebException, which record the message and flags and return false so a failing method can
 * return their result directly. PageNotFound marks failures where no server response was obtained.
 */
using DownloadService.RequestModel.Client.Responses;
using System;
using System.Net;
using System.IO;
using System.Text;

namespace DownloadService.RequestModel.Client.Requests
{
    public abstract class ServiceRequest : Request
    {
        private string _error;
        private bool _isError;
        private bool _pageNotFound;
        private ServiceObject _responseObject;

        public ServiceRequest(Uri uri)
            : base(uri)
        { }

        public ServiceObject ResponseObject { get { return _responseObject; } protected set { _responseObject = value; } }

        public string Error { get { return _error; } protected set { _error = value; } }

        public bool IsError { get { return _isError; } protected set { _isError = value; } }

        public bool PageNotFound { get { return _pageNotFound; } protected set { _pageNotFound = value; } }

        public string RawResponse
        {
            get
            {
                // Before any response has been stored this returns an empty string rather than
                // null.
                if (_responseObject == null)
                    return string.Empty;
                return _responseObject.RawData;
            }
        }

        protected bool RaiseError(string message)
        {
            Error = message;
            IsError = true;
            return false;
        }

        protected bool RaisePageNotFoundError(string message)
        {
            PageNotFound = true;
            // Sets PageNotFound in addition to the ordinary error flags.
            return RaiseError(message);
        }

        protected bool AddDataToWebRequest(string data)
        {
            try
            {
                using (Stream request_stream = webRequest.GetRequestStream())
                {
                    // Encodes as UTF-8 whatever the request's content type; opening the request
                    // stream sends the headers, so method and headers must be final by now.
                    byte[] post_bytes = Encoding.UTF8.GetBytes(data);
                    request_stream.Write(post_bytes, 0, post_bytes.Length);
                }
                return true;
            }
            catch (Exception e)
            {
                // Any failure here, including a body on a GET request or an unreachable host, is
                // recorded as page-not-found.
                return RaisePageNotFoundError(e.Message);
            }
        }

        protected bool RaiseWebException(Exception e)
        {
            // A WebException without a response means the server was not reached or did not reply,
            // e.g. a DNS or connection failure; HTTP error statuses carry a response and become
            // ordinary errors.
            if (e is WebException && (e as WebException).Response == null)
                return RaisePageNotFoundError(e.Message);
            return RaiseError(e.Message);
        }

        protected string ReadWebResponseAsString()
        {
            string raw_response;
            // GetResponse throws WebException for HTTP error statuses; disposing the reader also
            // closes the response stream.
            using (var stream = new StreamReader((webRequest.GetResponse() as HttpWebResponse).GetResponseStream()))
            {
                raw_response = stream.ReadToEnd();
            }
            return raw_response;
        }

        protected void addTokenToRequest(string token)
        {
            // Adds a bearer Authorization header, e.g. token abc gives "Bearer abc".
            AddKeyValueToHeader("Authorization", string.Format("Bearer {0}", token));
        }
    }
}
