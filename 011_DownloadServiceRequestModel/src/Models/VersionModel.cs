/*
 * One version entry holding its files; AutoUpdate stores lists of these and GetFilesForVersion
 * walks them.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using DownloadService.RequestModel.Client.Helper;

namespace DownloadService.RequestModel.Models
{
    [JsonObject("version")]
    public class VersionModel
    {
        [JsonProperty("files", NullValueHandling = NullValueHandling.Ignore)]
        public IEnumerable<FileModel> Files { get; set; }
    }
}
