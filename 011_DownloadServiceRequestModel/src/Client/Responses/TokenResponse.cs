/*
 * Wraps an OAuth token endpoint reply by reading the access_token, error, expires_in and
 * token_type fields, or records an HTTP-level failure passed in by the caller.
 */
using System.Net;

namespace DownloadService.RequestModel.Client.Responses
{
    public class TokenResponse : ServiceObject
    {
        #region Access Token Response Constructors

        public TokenResponse(string rawData) : base(rawData)
        {

        }

        public TokenResponse(HttpStatusCode httpStatusCode, string reason)
            : this(reason)
        {
            IsHttpError = true;
            HttpErrorstatusCode = httpStatusCode;
            HttpErrorReason = reason;
        }

        #endregion

        public string AccessToken
        {
            get { return GetStringOrNull("access_token"); }
        }

        public string TokenError
        {
            get { return GetStringOrNull("error"); }
        }

        public bool IsTokenError
        {
            // The token counts as failed when the body has a non-empty error field or the object
            // was built from an HTTP error.
            get { return !string.IsNullOrEmpty(GetStringOrNull("error")) || IsHttpError; }
        }

        public long ExpiresIn
        {
            get { return GetLongOrNull("expires_in"); }
        }

        public string TokenType
        {
            get { return GetStringOrNull("token_type"); }
        }
    }
}
