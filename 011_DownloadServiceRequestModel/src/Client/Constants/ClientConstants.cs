/*
 * String constants shared by the client: endpoint paths beginning with '/', the header names read
 * from download responses, and the MIME types for JSON bodies, form bodies and binary file
 * responses. WebResponseFileReader compares the octet-stream type and the Content-Disposition
 * header name exactly, so changing either alters which responses are accepted.
 */
namespace DownloadService.RequestModel.Client.Constants
{
    public static class ClientConstants
    {
        public static class OAuth
        {
            public const string TokenUrl = @"/oauth/token";
            public const string CheckinUrl = @"/api/webcheck";
        }

        public const string ContentTypeForDownloadFileResponse = "application/octet-stream";
        public const string FileNameHeader = @"Content-Disposition";
        public const string TransferEncoding = @"Transfer-Encoding";

        public const string DownloadFileUrl = @"/api/download";
        public const string WebCheckUrl = @"/licence/checkin";
        public const string ListFilesUrl = @"/licence/versions";

        public const string JsonContentType = @"application/json";
        public const string FormContentType = @"application/x-www-form-urlencoded";
    }
}
