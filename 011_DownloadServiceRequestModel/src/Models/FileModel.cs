/*
 * One downloadable file with its id, name, description, numeric version and version text.
 */
using DownloadService.RequestModel.Client.Helper;
using Newtonsoft.Json;

namespace DownloadService.RequestModel.Models
{
    [JsonObject("file")]
    public class FileModel
    {
        /// <summary>
        /// Bound to the JSON key fildId exactly as written; when that key is absent, FileId stays
        /// 0.
        /// </summary>
        [JsonProperty("fildId")]
        public int FileId { get; set; }

        [JsonProperty("fileName")]
        public string FileName { get; set; }

        [JsonProperty("fileDescription")]
        public string FileDescription { get; set; }

        /// <summary>
        /// Compared with the requested number in DownloadClient.GetFilesForVersion.
        /// </summary>
        [JsonProperty("versionNumber")]
        public int VersionNumber { get; set; }

        [JsonProperty("versionText")]
        public string VersionText { get; set; }
    }
}
