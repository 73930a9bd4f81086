namespace Server.Models
{
    public class DataExtractionConfiguration
    {
        public string Endpoint { get; set; }
    }
}
