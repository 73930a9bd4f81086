using Microsoft.Extensions.Logging;
using System.Buffers.Binary;
using System.Net.Sockets;
using System.Text;
using WebsocketProxy.Configuration.Server;
using WebsocketProxy.Cryptography;

namespace WebsocketProxy.Connections.EdProServer;

/// <summary>
/// The TCP connection to the EdPro server for one client. Each message is framed as a
/// 4-byte little-endian length followed by the message's UTF-8 text.
/// </summary>
public class EdProServerConnection(
    ILogger<EdProServerConnection> logger,
    ServerConfiguration serverConfiguration,
    ICryptographicFunctions cryptographicFunctions) : IEdProServerConnection
{
    private readonly ILogger<EdProServerConnection> _logger = logger;
    private readonly ServerConfiguration _serverConfiguration = serverConfiguration;
    private readonly object _sendLock = new();
    private TcpClient? _tcpClient;
    private NetworkStream? _stream;
    private int _closed;

    public event EventHandler<string>? MessageReceived;
    public event EventHandler<string>? ConnectionClosed;

    public byte[] Salt { get; } = cryptographicFunctions.GenerateSalt();

    public void Connect()
    {
        _tcpClient = new TcpClient();
        _tcpClient.Connect(_serverConfiguration.ServerAddress, _serverConfiguration.ServerPort);
        _stream = _tcpClient.GetStream();
        _logger.LogInformation("Connected to Server {0}:{1}", _serverConfiguration.ServerAddress, _serverConfiguration.ServerPort);
        new Thread(ReceiveThread) { IsBackground = true }.Start();
    }

    public bool Send(string message)
    {
        NetworkStream? stream = _stream;
        if (stream == null)
        {
            return false;
        }
        byte[] text = Encoding.UTF8.GetBytes(message);
        byte[] frame = new byte[4 + text.Length];
        BinaryPrimitives.WriteInt32LittleEndian(frame, text.Length);
        text.CopyTo(frame, 4);
        try
        {
            lock (_sendLock)
            {
                stream.Write(frame);
            }
            return true;
        }
        catch (Exception)
        {
            _logger.LogWarning("Unable to send to Server");
            Close();
            return false;
        }
    }

    public void Close()
    {
        if (_tcpClient == null || Interlocked.Exchange(ref _closed, 1) == 1)
        {
            return;
        }
        _tcpClient.Close();
        ConnectionClosed?.Invoke(this, "Server connection closed");
    }

    private void ReceiveThread()
    {
        byte[] size = new byte[4];
        try
        {
            while (true)
            {
                _stream!.ReadExactly(size);
                int length = BinaryPrimitives.ReadInt32LittleEndian(size);
                if (length < 0)
                {
                    throw new InvalidDataException($"Invalid message size {length}");
                }
                byte[] text = new byte[length];
                _stream.ReadExactly(text);
                MessageReceived?.Invoke(this, Encoding.UTF8.GetString(text));
            }
        }
        catch (Exception ex)
        {
            if (Volatile.Read(ref _closed) == 0)
            {
                _logger.LogWarning("Server connection lost: {0}", ex.Message);
            }
        }
        Close();
    }
}
