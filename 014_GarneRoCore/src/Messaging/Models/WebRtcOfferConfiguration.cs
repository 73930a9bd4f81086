namespace GarneRo.Core.Messaging.Models
{
    public class WebRtcOfferConfiguration
    {
        public string ConnectionId { get; set; }
        public string[] IceServers { get; set; }
    }
}
