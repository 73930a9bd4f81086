/*
 * Posts a licence check-in as JSON and turns the reply into a CheckinLicenceResponseModel. Both
 * public check-in paths serialize a model and pass the text to Checkin_pri. Checkin_pri sends it,
 * keeps the reply in ResponseObject and returns the reply text, or an empty string on failure.
 * ConstructCheckinLicenceResponseModel then deserializes from that stored ResponseObject, so it
 * only has a result after a check-in on the same instance.
 */
using DownloadService.RequestModel.Client.Responses;
using DownloadService.RequestModel.Models;
using System;
using Newtonsoft.Json;

namespace DownloadService.RequestModel.Client.Requests
{
    public class CheckinRequest : ServiceRequest
    {
        public CheckinRequest(Uri uri)
            : base(uri)
        {
            SetUpWebRequest("application/json");
        }

        public CheckinLicenceResponseModel CheckinAndConstruct(CheckinRequestModel model)
        {
            var result = Checkin(model);
            // An empty string from Checkin means a null model, a failed body write or a web error,
            // so no response is parsed.
            if (result.Equals(string.Empty))
            {
                return null;
            }
            return ConstructCheckinLicenceResponseModel();
        }

        public CheckinLicenceResponseModel ConstructCheckinLicenceResponseModel()
        {
            if (ResponseObject == null)
            {
                return null;
            }
            var model = ResponseObject.ConstructResponse<CheckinLicenceResponseModel>();
            if (model == null)
            {
                // A null model means the stored reply was not a JSON object or did not
                // deserialize. ConstuctError is set only in the second case, so it may be null
                // here.
                RaiseError(ResponseObject.ConstuctError);
            }
            return model;
        }

        public string Checkin(CheckinRequestModel model)
        {
            if (model == null)
            {
                return string.Empty;
            }
            string data = JsonConvert.SerializeObject(model);
            return Checkin_pri(data);
        }

        public CheckinLicenceResponseModel CheckinWithToken(string token, CheckinLicenceRequestModel model)
        {
            // The token header goes on before Checkin_pri writes the body, because request headers
            // cannot change once the request stream is open.
            addTokenToRequest(token);
            string data = JsonConvert.SerializeObject(model);
            var result = Checkin_pri(data);
            if (result.Equals(string.Empty))
            {
                return null;
            }
            return ConstructCheckinLicenceResponseModel();
        }

        private string Checkin_pri(string data)
        {
            if (!AddDataToWebRequest(data))
            {
                return string.Empty;
            }
            try
            {
                // Reading the response can throw WebException, for example on an HTTP error
                // status. On success the reply is kept in ResponseObject for
                // ConstructCheckinLicenceResponseModel.
                ResponseObject = new ServiceResponse(ReadWebResponseAsString());
                return ResponseObject.RawData;
            }
            catch (System.Net.WebException e)
            {
                RaiseWebException(e);
                return string.Empty;
            }
        }
    }
}
