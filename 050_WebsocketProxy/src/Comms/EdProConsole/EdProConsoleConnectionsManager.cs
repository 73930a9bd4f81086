using Microsoft.Extensions.Logging;
using System.Buffers.Binary;
using System.Net.Sockets;
using System.Security.Cryptography;
using WebsocketProxy.Comms.MessagePayloads;
using WebsocketProxy.DTO;

namespace WebsocketProxy.Comms.EdProConsole;

/// <summary>
/// The console's remote-desktop connection for a client that accepted a DESKTOPSEND: a TCP connection to
/// the console whose frames are a 4-byte length followed by AES (key and IV from the DESKTOPSEND) data.
/// One connection at a time.
/// </summary>
public class EdProConsoleConnectionsManager(ILogger<EdProConsoleConnectionsManager> logger) : IEdProConsoleConnectionsManager
{
    private const int PictureData = 0x0737;

    private readonly ILogger<EdProConsoleConnectionsManager> _logger = logger;
    private readonly object _lock = new();
    private TcpClient? _tcpClient;
    private Aes? _aes;

    public void ConnectToConsole(DesktopSend desktopSend)
    {
        Stop();
        Aes aes = Aes.Create();
        aes.Key = Convert.FromHexString(desktopSend.AESKey);
        aes.IV = Convert.FromHexString(desktopSend.AESIv);
        foreach (string address in desktopSend.IPAddressList)
        {
            TcpClient client = new();
            try
            {
                client.Connect(address, desktopSend.Port);
                lock (_lock)
                {
                    _tcpClient = client;
                    _aes = aes;
                    Authenticate();
                }
                _logger.LogInformation("Connected to console {0} at {1}:{2}", desktopSend.ConsoleId, address, desktopSend.Port);
                return;
            }
            catch (Exception ex)
            {
                _logger.LogWarning("Failed to connect to console at {0}:{1}: {2}", address, desktopSend.Port, ex.Message);
                Stop();
            }
        }
    }

    public bool SendThumbnail(EdProThumbnail thumbnail)
    {
        byte[] frame = new byte[0x14 + thumbnail.Data.Length];
        BinaryPrimitives.WriteInt32LittleEndian(frame, thumbnail.Data.Length + 16);
        BinaryPrimitives.WriteInt32LittleEndian(frame.AsSpan(4), PictureData);
        BinaryPrimitives.WriteInt16LittleEndian(frame.AsSpan(12), (short)thumbnail.Width);
        BinaryPrimitives.WriteInt16LittleEndian(frame.AsSpan(14), (short)thumbnail.Height);
        BinaryPrimitives.WriteInt16LittleEndian(frame.AsSpan(16), (short)thumbnail.Width);
        BinaryPrimitives.WriteInt16LittleEndian(frame.AsSpan(18), (short)thumbnail.Height);
        thumbnail.Data.CopyTo(frame, 0x14);
        try
        {
            lock (_lock)
            {
                if (_tcpClient == null)
                {
                    _logger.LogWarning("No console connection available to send thumbnail.");
                    return false;
                }
                EncryptAndSend(frame);
            }
            return true;
        }
        catch (Exception)
        {
            _logger.LogWarning("Error sending thumbnail. Console disconnected?");
            Stop();
            return false;
        }
    }

    public void Stop()
    {
        lock (_lock)
        {
            _tcpClient?.Close();
            _tcpClient = null;
        }
    }

    private void Authenticate()
    {
        EncryptAndSend(RandomNumberGenerator.GetBytes(4));
        int challenge = BinaryPrimitives.ReadInt32LittleEndian(ReceiveAndDecrypt());
        byte[] answer = new byte[4];
        BinaryPrimitives.WriteInt32LittleEndian(answer, (challenge ^ 77) + 34);
        EncryptAndSend(answer);
    }

    private void EncryptAndSend(byte[] data)
    {
        byte[] encrypted = _aes!.EncryptCbc(data, _aes.IV);
        byte[] size = new byte[4];
        BinaryPrimitives.WriteInt32LittleEndian(size, encrypted.Length);
        NetworkStream stream = _tcpClient!.GetStream();
        stream.Write(size);
        stream.Write(encrypted);
    }

    private byte[] ReceiveAndDecrypt()
    {
        NetworkStream stream = _tcpClient!.GetStream();
        byte[] size = new byte[4];
        stream.ReadExactly(size);
        byte[] data = new byte[BinaryPrimitives.ReadInt32LittleEndian(size)];
        stream.ReadExactly(data);
        return _aes!.DecryptCbc(data, _aes.IV);
    }
}
