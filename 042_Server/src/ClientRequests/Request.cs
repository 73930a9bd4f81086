namespace Server.ClientRequests
{
    /// <summary>
    /// Names of the requests that a client's request pump answers.
    /// </summary>
    public static class Request
    {
        public const string SetThumbnailSize = "SetThumbnailSize";
        public const string StartDesktopSend = "StartDesktopSend";
        public const string StopDesktopSend = "StopDesktopSend";
    }
}
