/*
 * Requests an OAuth 2.0 access token using the client credentials grant. The three-argument
 * constructor sets a Basic Authorization header from the client id and a password.
 * RequestClientCredentials then writes a form-encoded body with grant_type and an optional scope,
 * and reads the reply into a TokenResponse. Failures while writing the body or reading the reply
 * come back as a TokenResponse flagged as an HTTP error, with NotFound and the Error text, instead
 * of as exceptions.
 */
using System;
using System.Collections.Generic;
using System.Net;
using DownloadService.RequestModel.Client.Helper;
using DownloadService.RequestModel.Client.Requests;
using DownloadService.RequestModel.Client.Responses;
using DownloadService.RequestModel.Configuration;

namespace DownloadService.RequestModel.Client.Security.OpenAuthentication.Request
{
    public class OAuth2Client : ServiceRequest
    {
        /// <summary>
        /// Read by the constructor for ClientId; stays null when only the Uri constructor is used.
        /// </summary>
        private OAuthConfig clientConfig;
        
        public OAuth2Client(Uri uri)
            : base(uri)
        {
            SetUpWebRequest("application/x-www-form-urlencoded");
        }

        public OAuth2Client(Uri tokenUri, OAuthConfig conf, string v1FingerPrint)
            : this(tokenUri)
        {
            // A supplied fingerprint replaces the configured client secret as the Basic password.
            var pass = v1FingerPrint ?? conf.ClientSecret;
            clientConfig = conf;
            // Set at construction, before any body write opens the request stream.
            AddKeyValueToHeader("Authorization", BuildBasicAuthString(clientConfig.ClientId, pass));
        }
    
        private string BuildBasicAuthString(string username, string password)
        {
            // Example: id abc and password xyz give abc:xyz, which is UTF-8 encoded and then
            // Base64 encoded to YWJjOnh5eg==, so the header is Basic YWJjOnh5eg==.
            var auth = string.Format("{0}:{1}", username, password);
            var bytes = System.Text.Encoding.UTF8.GetBytes(auth);
            var encodedAuth = Convert.ToBase64String(bytes);
            return string.Format("Basic {0}", encodedAuth);
        }

        private bool AddOAuthDataToWebRequest(string scope)
        {
            try
            {
                using (var dataStream = webRequest.GetRequestStream())
                {
                    byte[] output = FormUrlEncodedContent.GetContentByteArray(GetOAuthTokenDictionary(scope));
                    dataStream.Write(output, 0, output.Length);
                }
                return true;
            }
            catch (WebException e)
            {
                // Only a WebException is caught here. The result of RaisePageNotFoundError becomes
                // the success flag that RequestClientCredentials checks before reading Error.
                return RaisePageNotFoundError(e.Message);
            }
        }

        public TokenResponse RequestClientCredentials()
        {
            // A null scope means the form body carries only grant_type.
            return RequestClientCredentials(null);
        }

        public TokenResponse RequestClientCredentials(string scope)
        {
            if (!AddOAuthDataToWebRequest(scope))
            {
                return new TokenResponse(HttpStatusCode.NotFound, Error);
            }
            try
            {
                TokenResponse token = new TokenResponse(ReadWebResponseAsString());
                return token;
            }
            catch (WebException e)
            {
                RaiseWebException(e);
                return new TokenResponse(HttpStatusCode.NotFound, Error);
            }
        }

        /// <summary>
        /// For example, scope read gives the pairs grant_type=client_credentials and scope=read. A
        /// null or empty scope leaves the scope pair out.
        /// </summary>
        private Dictionary<string, string> GetOAuthTokenDictionary(string scope)
        {
            var dictionary = new Dictionary<string, string>();
            dictionary.Add("grant_type", "client_credentials");
            if (!string.IsNullOrEmpty(scope))
            {
                dictionary.Add("scope", scope);
            }
            return dictionary;
        }
    }
}
