/*
 * A check-in reply: the status and failure from the base class plus the licence, which may be
 * absent.
 */
using Newtonsoft.Json;

namespace DownloadService.RequestModel.Models
{
    public class CheckinLicenceResponseModel : LicenceResponseModel
    {
        [JsonProperty("licence", NullValueHandling = NullValueHandling.Ignore)]
        public EndUserLicenceModel Licence { get; set; }
    }
   
}
