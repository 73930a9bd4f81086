/*
 * Sends any model as JSON and deserializes the reply to a type the caller chooses, optionally
 * adding a token to the request first.
 */
using System;
using DownloadService.RequestModel.Client.Helper;
using DownloadService.RequestModel.Client.Requests;
using DownloadService.RequestModel.Client.Responses;
using DownloadService.RequestModel.Models;
using Newtonsoft.Json;

namespace DownloadService.RequestModel.Client.Requests
{
    public class DefaultRequest : ServiceRequest
    {

        public DefaultRequest(Uri checkinUri) : base(checkinUri)
        {
            SetUpWebRequest("application/json");
        }

        /// <summary>
        /// Reads the response for a given post request as a json object
        /// and deserializes it to a specified type.
        /// </summary>
        public T ReadResponseForRequest<T, B>(B requestModel)
        {
            try
            {
                string jsonData = JsonConvert.SerializeObject(requestModel);
                AddDataToWebRequest(jsonData);
                return Convertor.ConvertJsonToObject<T>(ReadWebResponseAsString());
            }
            catch (Exception e)
            {
                this.Error = e.Message;
                // Any failure in serializing, sending or converting is reported only through
                // Error. Callers get default(T), which is null for reference types and zero for
                // value types, so they must check Error to tell a zero result from a failure.
                return default(T);
            }
        }

        public T ReadResponseForRequest<T, B>(string token, B requestModel)
        {
            // The token is added before the overload writes the body.
            addTokenToRequest(token);
            return ReadResponseForRequest<T, B>(requestModel);
        }
    }
}
