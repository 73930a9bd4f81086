using Microsoft.Extensions.Logging.Abstractions;
using System.Buffers.Binary;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text.Json;
using WebsocketProxy.Comms.ChromeOSClient;
using WebsocketProxy.Comms.MessageConversion;
using WebsocketProxy.Comms.MessageHandlers;
using WebsocketProxy.Comms.MessageHandlers.ChromeOS;
using WebsocketProxy.Comms.MessageHandlers.Proxy;
using WebsocketProxy.Comms.MessageHandlers.Server;
using WebsocketProxy.Configuration.Server;
using WebsocketProxy.Cryptography;
using WebsocketProxy.Utilities.PreSharedData;

namespace Product.ProxyTests;

public class ProxyTests
{
    private static JsonElement Payload(Message message) => JsonDocument.Parse(message.Payload!).RootElement;

    [Fact]
    public void MessageHandlerFactory_CreatesTheThreeHandlers()
    {
        MessageHandlerFactory factory = new(NullLogger<IMessageHandlerFactory>.Instance, NullLogger<ChromeOSMessageHandler>.Instance,
            NullLogger<ServerMessageHandler>.Instance, NullLogger<ProxyMessageHandler>.Instance, new CryptographicFunctions(),
            new PreSharedDataProvider(new ServerConfiguration()), new MessageConverter());
        Assert.IsType<ChromeOSMessageHandler>(factory.CreateChromeOSMessageHandler(null!));
        Assert.IsType<ServerMessageHandler>(factory.CreateEdProServerMessageHandler(null!));
        Assert.IsType<ProxyMessageHandler>(factory.CreateProxyMessageHandler(null!));
    }

    [Fact]
    public void ServerMessageHandler_HandshakeAnnounceEchoAndForwarding()
    {
        using ProxyHarness proxy = new();
        proxy.Handshake();

        proxy.WriteToProxy("-1|ANNOUNCE\u0001\u0001\u000142");
        Message announce = proxy.ReceiveFromProxy();
        Assert.Equal("ANNOUNCE", announce.Command);
        Assert.Equal(42, JsonDocument.Parse(announce.Payload!).RootElement.GetProperty("PermanentClientID").GetInt32());

        proxy.WriteToProxy("ECHO\u0001\u00015\u0001SENDMESSAGE\u00017\u0002hello\bfalse");
        Message sendMessage = proxy.ReceiveFromProxy();
        Assert.Equal("SENDMESSAGE", sendMessage.Command);
        Assert.Equal("hello", Payload(sendMessage).GetProperty("Message").GetString());
        Assert.Equal("7", Payload(sendMessage).GetProperty("Sender").GetString());

        proxy.WriteToProxy("PINGROUPREANNOUNCE\u0002newpupil\u0001x");
        string reannounce = proxy.ReadFromProxy();
        Assert.Contains("\u0003newpupil\u0003", reannounce);
        Assert.Contains("Pin group reannounce", reannounce);

        proxy.WriteToProxy("UNKNOWNCOMMAND\u0002x");
        proxy.WriteToProxy("3|PONG\u0002");
        Assert.Equal("PONG", proxy.ReceiveFromProxy().Command);
    }

    [Fact]
    public void ServerMessageHandler_WrongServerAuthClosesTheConnection()
    {
        using ProxyHarness proxy = new();
        proxy.ConnectClient();
        proxy.WriteToProxy("-1|SERVER_AUTH_L2\u0002NO");
        Assert.Equal(0, proxy.Server!.Read(new byte[1]));
    }

    [Fact]
    public void ServerMessageHandler_LowPriorityMessagesAreDroppedWhileTheClientIsBusy()
    {
        using ProxyHarness proxy = new();
        proxy.Handshake();
        string groups = "<?xml version=\"1.0\" encoding=\"utf-16\"?><ArrayOfClsGroup />";

        proxy.WriteToProxy("SENDMESSAGE\u0002" + new string('x', 48 * 1024 * 1024));
        proxy.WriteToProxy("GROUPSOUTOFSYNC\u0002" + groups);
        proxy.WriteToProxy("PONG\u0002");
        Thread.Sleep(1000);
        Assert.Equal("SENDMESSAGE", proxy.ReceiveFromProxy().Command);
        Assert.Equal("PONG", proxy.ReceiveFromProxy().Command);

        proxy.WriteToProxy("GROUPSOUTOFSYNC\u0002" + groups);
        Assert.Equal("GROUPSOUTOFSYNC", proxy.ReceiveFromProxy().Command);
    }

    [Fact]
    public void ChromeOSMessageHandler_ForwardsToServerAndAnswersPing1WithPong()
    {
        using ProxyHarness proxy = new();
        proxy.Handshake();
        proxy.SendToProxy("PING1", new { ComputerNameUpperCase = "CHROMEBOOK1", UserName = "pupil", GroupsMD5 = "abc" }, false);
        Assert.Equal("PONG", proxy.ReceiveFromProxy().Command);
        Assert.Equal("PING1\u0002CHROMEBOOK1\bpupil\b\b\babc\b\b\b\b\b", proxy.ReadFromProxy());

        proxy.SendToProxy("LOGWEBSITE", new { Url = "http://example.org/", Title = "Example" }, false);
        Assert.Equal("LOGWEBSITE\u0002http://example.org/\bExample", proxy.ReadFromProxy());
    }

    [Fact]
    public void ProxyMessageHandler_ForwardWrappedAsEchoToConsoles()
    {
        using ProxyHarness proxy = new();
        proxy.Handshake();
        proxy.WriteToProxy("-1|ANNOUNCE\u0001\u0001\u000142");
        proxy.ReceiveFromProxy();

        string wrapped = JsonSerializer.Serialize(new Message("ANSWERQUESTION", JsonSerializer.Serialize(new { Answer = "yes" }), false));
        proxy.SendToProxy("Forward", new { Message = wrapped, ConsoleIds = new[] { 3, 4 } }, true);
        Assert.Equal("ECHO\u0001\u00013,4,\u0001ANSWERQUESTION\u000142\u0002yes", proxy.ReadFromProxy());
    }

    [Fact]
    public void ProxyMessageHandler_DesktopSendAcceptedConnectsToTheConsoleAndThumbnailsReachIt()
    {
        using ProxyHarness proxy = new();
        proxy.ConnectClient();
        TcpListener console = new(IPAddress.Loopback, 0);
        console.Start();
        using Aes aes = Aes.Create();
        aes.GenerateKey();
        aes.GenerateIV();
        proxy.SendToProxy("DesktopSendAccepted", new
        {
            ConsoleId = 3, IPAddressList = new[] { "127.0.0.1" }, Port = ((IPEndPoint)console.LocalEndpoint).Port,
            AESKey = Convert.ToHexString(aes.Key), AESIv = Convert.ToHexString(aes.IV), Scale = 0.5, UserName = "teacher", Thumbnails = true
        }, true);

        using TcpClient consoleClient = console.AcceptTcpClient();
        NetworkStream stream = consoleClient.GetStream();
        stream.ReadTimeout = 10000;
        Assert.Equal(4, ReadConsoleFrame(stream, aes).Length);
        WriteConsoleFrame(stream, aes, BitConverter.GetBytes(1000));
        Assert.Equal((1000 ^ 77) + 34, BitConverter.ToInt32(ReadConsoleFrame(stream, aes)));

        proxy.SendToProxy("Thumbnail", new { Width = 2, Height = 1, ThumbnailData = "data:image/png;base64," + Convert.ToBase64String([1, 2, 3]) }, true);
        byte[] frame = ReadConsoleFrame(stream, aes);
        Assert.Equal(0x0737, BitConverter.ToInt32(frame, 4));
        Assert.Equal(2, BitConverter.ToInt16(frame, 12));
        Assert.Equal(new byte[] { 1, 2, 3 }, frame[0x14..]);
        console.Stop();
    }

    private static byte[] ReadConsoleFrame(NetworkStream stream, Aes aes)
    {
        byte[] size = new byte[4];
        stream.ReadExactly(size);
        byte[] data = new byte[BinaryPrimitives.ReadInt32LittleEndian(size)];
        stream.ReadExactly(data);
        return aes.DecryptCbc(data, aes.IV);
    }

    private static void WriteConsoleFrame(NetworkStream stream, Aes aes, byte[] data)
    {
        byte[] encrypted = aes.EncryptCbc(data, aes.IV);
        stream.Write(BitConverter.GetBytes(encrypted.Length));
        stream.Write(encrypted);
    }
}
