namespace WebsocketProxy.Comms.MessagePayloads;

public class DesktopSend
{
    public int ConsoleId { get; }
    public string[] IPAddressList { get; }
    public int Port { get; }
    public string AESKey { get; }
    public string AESIv { get; }
    public double Scale { get; }
    public string UserName { get; }
    public bool Thumbnails { get; }

    public DesktopSend(int consoleId, string[] ipAddressList, int port, string aesKey, string aesIv, double scale, string userName, bool thumbnails)
    {
        ConsoleId = consoleId;
        IPAddressList = ipAddressList;
        Port = port;
        AESKey = aesKey;
        AESIv = aesIv;
        Scale = scale;
        UserName = userName;
        Thumbnails = thumbnails;
    }
}
