namespace ConnectionServiceClient
{
    /// <summary>
    /// Status of the connection service in relation to the server.
    /// </summary>
    public enum StatusCode
    {
        Connected,
        ConnectionFailed,
        NotStarted,
        NotRunning,
        NotConnected,
        RequiresRestart
    }
}
