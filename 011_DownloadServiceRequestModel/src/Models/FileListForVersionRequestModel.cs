/*
 * Asks for the file list of one build version, with the client credentials and licence check-in
 * details from the base class.
 */
using Newtonsoft.Json;
using DownloadService.RequestModel.Client.Helper;

namespace DownloadService.RequestModel.Models
{
    public class FileListForVersionRequestModel : FileRequestModel
    {
        [JsonProperty("version")]
        public int Version { get; set; }
    }
}
