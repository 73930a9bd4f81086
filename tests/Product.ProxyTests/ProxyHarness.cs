using Microsoft.Extensions.Logging.Abstractions;
using System.Buffers.Binary;
using System.Net;
using System.Net.Sockets;
using System.Net.WebSockets;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using WebsocketProxy;
using WebsocketProxy.Comms.ChromeOSClient;
using WebsocketProxy.Configuration.Server;

namespace Product.ProxyTests;

/// <summary>
/// The proxy as the program starts it, with a WebSocket client and a TCP peer standing for the server on 127.0.0.1.
/// </summary>
public sealed class ProxyHarness : IDisposable
{
    public const string PreSharedKey = "shared-for-tests";
    private static readonly TimeSpan Timeout = TimeSpan.FromSeconds(10);

    private readonly TcpListener _serverListener = new(IPAddress.Loopback, 0);
    private readonly ProxyServer _proxy;
    private readonly string _settingsFile = Path.GetTempFileName();
    public ClientWebSocket Client { get; } = new();
    public NetworkStream? Server { get; private set; }
    public string Salt { get; private set; } = "";

    public ProxyHarness()
    {
        _serverListener.Start();
        TcpListener free = new(IPAddress.Loopback, 0);
        free.Start();
        int port = ((IPEndPoint)free.LocalEndpoint).Port;
        free.Stop();
        File.WriteAllText(_settingsFile, JsonSerializer.Serialize(new
        {
            ServerConfiguration = new
            {
                ServerAddress = "127.0.0.1",
                ServerPort = ((IPEndPoint)_serverListener.LocalEndpoint).Port,
                ListenPrefix = $"http://127.0.0.1:{port}/",
                PreSharedKey
            }
        }));
        _proxy = new ProxyServer(NullLoggerFactory.Instance, new ServerConfigurationProvider(_settingsFile));
        _proxy.Start();
        Client.ConnectAsync(new Uri($"ws://127.0.0.1:{port}/"), Cts().Token).Wait();
    }

    public static CancellationTokenSource Cts() => new(Timeout);

    public void SendToProxy(string command, object? payload, bool isProxyMessage)
    {
        string json = JsonSerializer.Serialize(new Message(command, payload as string ?? (payload == null ? "" : JsonSerializer.Serialize(payload)), isProxyMessage));
        Client.SendAsync(Encoding.UTF8.GetBytes(json), WebSocketMessageType.Text, true, Cts().Token).Wait();
    }

    public Message ReceiveFromProxy()
    {
        MemoryStream message = new();
        byte[] buffer = new byte[65536];
        WebSocketReceiveResult result;
        do
        {
            result = Client.ReceiveAsync(buffer, Cts().Token).Result;
            message.Write(buffer, 0, result.Count);
        } while (!result.EndOfMessage);
        return JsonSerializer.Deserialize<Message>(message.ToArray())!;
    }

    /// <summary>The client announces itself; the server peer takes the connection and reads AUTHENTICATE_L2.</summary>
    public void ConnectClient()
    {
        SendToProxy("ClientInformation", new { User = "pupil", Host = "CHROMEBOOK1", Version = "1.0", OS = "ChromeOS",
            LoginTime = "09:00", DomainName = "school", PublicIP = "127.0.0.1", FullName = "A Pupil" }, true);
        Task<TcpClient> accept = _serverListener.AcceptTcpClientAsync();
        Assert.True(accept.Wait(Timeout));
        Server = accept.Result.GetStream();
        Server.ReadTimeout = (int)Timeout.TotalMilliseconds;
        string authenticate = ReadFromProxy();
        Assert.StartsWith("AUTHENTICATE_L2\u0002", authenticate);
        Salt = authenticate["AUTHENTICATE_L2\u0002".Length..];
    }

    /// <summary>ConnectClient and the whole CHALLENGE_L2 / SERVER_AUTH_L2 handshake.</summary>
    public void Handshake()
    {
        ConnectClient();
        string nonce = Convert.ToHexString(RandomNumberGenerator.GetBytes(64)).ToLowerInvariant();
        WriteToProxy("-1|CHALLENGE_L2\u0002" + nonce);
        Assert.Equal("RESPONSE_L2\u0002" + ExpectedResponse(Salt, nonce), ReadFromProxy());
        WriteToProxy("-1|SERVER_AUTH_L2\u0002OK");
        Assert.Equal("CLIENT_AUTH_L2\u0002OK", ReadFromProxy());
        Assert.Contains("becoming workstation", ReadFromProxy());
        Assert.Equal("ConnectedToServer", ReceiveFromProxy().Command);
    }

    /// <summary>The answer the server expects, computed here from the protocol's description.</summary>
    public static string ExpectedResponse(string salt, string nonce)
    {
        byte[] key = Encoding.ASCII.GetBytes(salt);
        byte[] nonceBytes = Encoding.ASCII.GetBytes(nonce);
        byte[] nonceHash = SHA512.HashData([.. key, .. nonceBytes]);
        byte[] preShared = Encoding.ASCII.GetBytes(Convert.ToHexString(SHA512.HashData([.. Encoding.UTF8.GetBytes(PreSharedKey), .. nonceHash])).ToLowerInvariant());
        byte[] hash = [.. nonceBytes, .. preShared, .. Encoding.ASCII.GetBytes("753f"), .. key];
        for (int i = 0; i <= 1000; i++)
        {
            hash = SHA512.HashData(hash);
        }
        return Convert.ToHexString(hash).ToLowerInvariant();
    }

    public void WriteToProxy(string message)
    {
        byte[] text = Encoding.UTF8.GetBytes(message);
        byte[] size = new byte[4];
        BinaryPrimitives.WriteInt32LittleEndian(size, text.Length);
        Server!.Write(size);
        Server.Write(text);
    }

    public string ReadFromProxy()
    {
        byte[] size = new byte[4];
        Server!.ReadExactly(size);
        byte[] text = new byte[BinaryPrimitives.ReadInt32LittleEndian(size)];
        Server.ReadExactly(text);
        return Encoding.UTF8.GetString(text);
    }

    public void Dispose()
    {
        Client.Dispose();
        Server?.Dispose();
        _proxy.Stop();
        _serverListener.Stop();
        File.Delete(_settingsFile);
    }
}
