using Newtonsoft.Json;

namespace DownloadService.RequestModel.Models
{
    /// <summary>
    /// Model containing required information for downloading a file including client OAuth details
    /// </summary>
    public class DownloadFileRequestModel : FileRequestModel
    {
        [JsonProperty("fileId", Required = Required.AllowNull)]
        public int FileId { get; set; }
    }
}
