/*
 * The file list reply: the licence, read from the licenceKey field, and the files grouped by
 * version.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using DownloadService.RequestModel.Client.Helper;

namespace DownloadService.RequestModel.Models
{
    public class FileListForVersionResponseModel 
    {
        [JsonProperty("licenceKey", NullValueHandling = NullValueHandling.Ignore)]
        public EndUserLicenceModel LicenceKey { get; set; }

        /// <summary>
        /// AutoUpdate saves only this part, and rejects the reply when it is null or empty.
        /// </summary>
        [JsonProperty("versions", NullValueHandling = NullValueHandling.Ignore)]
        public IEnumerable<VersionModel> Versions { get; set; }
    }
}
