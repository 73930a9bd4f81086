namespace Client
{
    public class WhoAreYouResponse
    {
        public string SessionId { get; set; }
        public string ClientId { get; set; }
    }
}
