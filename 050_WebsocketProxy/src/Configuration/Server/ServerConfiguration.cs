namespace WebsocketProxy.Configuration.Server;

public class ServerConfiguration
{
    /// <summary>Address of the EdPro server the clients are joined to.</summary>
    public string ServerAddress { get; set; } = "127.0.0.1";
    public int ServerPort { get; set; }

    /// <summary>The data the proxy and the server share for the CHALLENGE_L2 handshake.</summary>
    public string PreSharedKey { get; set; } = "";

    /// <summary>Prefix the WebSocket listener for the ChromeOS clients answers on, e.g. http://127.0.0.1:8181/</summary>
    public string ListenPrefix { get; set; } = "http://127.0.0.1:8181/";
}
