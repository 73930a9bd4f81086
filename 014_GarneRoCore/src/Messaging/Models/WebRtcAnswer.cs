namespace GarneRo.Core.Messaging.Models
{
    public class WebRtcAnswer
    {
        public string Sdp { get; set; }
        public string ConnectionId { get; set; }
        public int? ClientId { get; set; }
        public string SessionId { get; set; }
    }
}
