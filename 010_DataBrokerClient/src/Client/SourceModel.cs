/*
 * Carries a source name, a server id and the data as a plain string.
 */
namespace DataBrokerClient.Client
{
    public class SourceModel
    {
        public string Source { get; set; }
        public string ServerID { get; set; }
        public string Data { get; set; }
    }
}
