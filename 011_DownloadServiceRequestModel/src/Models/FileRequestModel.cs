/*
 * Base for file requests: the client id and secret plus the licence check-in details under
 * checkinRequestModel.
 */
using DownloadService.RequestModel.Client.Helper;
using Newtonsoft.Json;

namespace DownloadService.RequestModel.Models
{
    public class FileRequestModel : ServiceModel
    {
        [JsonProperty("checkinRequestModel")]
        public CheckinLicenceRequestModel CheckinRequestModel { get; set; }
    }
}
