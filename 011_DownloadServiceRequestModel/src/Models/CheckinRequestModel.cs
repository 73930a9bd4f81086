using Newtonsoft.Json;

namespace DownloadService.RequestModel.Models
{
    /// <summary>
    /// Model containing required information for a webcheck including client OAuth details
    /// </summary>
    public class CheckinRequestModel : ServiceModel
    {
        [JsonProperty("webcheckRequestModel")]
        public CheckinLicenceRequestModel WebCheckRequestModel { get; set; }
    }
}
