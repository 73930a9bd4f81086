/*
 * The connection states the client can report.
 */
namespace DataBrokerClient.Client
{
    public enum StatusCode
    {
        Connected,
        ConnectionFailed,
        NotStarted,
        NotRunning,
        NotConnected
    }
}
