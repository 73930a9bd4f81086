namespace ConnectionServiceClient.Requests
{
    /// <summary>Where to reply to a legacy request, which route it asks for and the id it is answered under.</summary>
    public class RequestProperties
    {
        public RequestProperties(string okReplyUrl, string errorReplyUrl, string request, string correlationId)
        {
            OkReplyUrl = okReplyUrl;
            ErrorReplyUrl = errorReplyUrl;
            Request = request;
            CorrelationId = correlationId;
        }

        public string OkReplyUrl { get; }
        public string ErrorReplyUrl { get; }
        public string Request { get; }
        public string CorrelationId { get; }
    }
}
