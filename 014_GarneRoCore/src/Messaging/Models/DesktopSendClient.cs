namespace GarneRo.Core.Messaging.Models
{
    public class DesktopSendClient
    {
        public string ClientId { get; set; }
        public string SessionId { get; set; }
        public string ClientUsername { get; set; }
        public string ConnectionId { get; set; }
    }
}
