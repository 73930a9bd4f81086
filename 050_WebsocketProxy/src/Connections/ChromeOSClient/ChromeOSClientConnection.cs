using Microsoft.Extensions.Logging;
using System.Net.WebSockets;
using System.Text;
using System.Text.Json;
using WebsocketProxy.Comms.ChromeOSClient;

namespace WebsocketProxy.Connections.ChromeOSClient;

/// <summary>
/// The WebSocket of one ChromeOS client: JSON messages in and out.
/// </summary>
public class ChromeOSClientConnection(ILogger<ChromeOSClientConnection> logger, WebSocket webSocket, string remoteEndpoint) : IChromeOSClientConnection
{
    private readonly ILogger<ChromeOSClientConnection> _logger = logger;
    private readonly WebSocket _webSocket = webSocket;
    private readonly string _remoteEndpoint = remoteEndpoint;
    private readonly CancellationTokenSource _cancellationTokenSource = new();
    private readonly SemaphoreSlim _sendLock = new(1, 1);
    private int _pendingSends;
    private int _closed;

    public event EventHandler<string>? MessageReceived;
    public event EventHandler<string>? ConnectionClosed;

    public async Task<bool> Send(string message)
    {
        Interlocked.Increment(ref _pendingSends);
        await _sendLock.WaitAsync();
        try
        {
            await _webSocket.SendAsync(Encoding.UTF8.GetBytes(message), WebSocketMessageType.Text, true, _cancellationTokenSource.Token);
            return true;
        }
        catch (Exception)
        {
            _logger.LogWarning("Unable to send to Client {0}", _remoteEndpoint);
            return false;
        }
        finally
        {
            _sendLock.Release();
            Interlocked.Decrement(ref _pendingSends);
        }
    }

    public async Task Send(string command, object payload, bool isProxyMessage = false)
    {
        string jsonPayload = payload != null ? JsonSerializer.Serialize(payload) : "";
        await Send(JsonSerializer.Serialize(new Message(command, jsonPayload, isProxyMessage)));
    }

    public async Task ListenForMessages()
    {
        CancellationToken cancellationToken = _cancellationTokenSource.Token;
        List<byte> currentMessage = [];
        byte[] buffer = new byte[8192];
        while (!cancellationToken.IsCancellationRequested)
        {
            try
            {
                WebSocketReceiveResult result = await _webSocket.ReceiveAsync(buffer, cancellationToken);
                if (result.MessageType == WebSocketMessageType.Close)
                {
                    break;
                }
                currentMessage.AddRange(buffer.AsSpan(0, result.Count).ToArray());
                if (result.EndOfMessage)
                {
                    string message = Encoding.UTF8.GetString(currentMessage.ToArray());
                    currentMessage.Clear();
                    MessageReceived?.Invoke(this, message);
                }
            }
            catch (Exception ex)
            {
                if (!cancellationToken.IsCancellationRequested)
                {
                    _logger.LogWarning("Connection error. Client disconnected? ({0}) {1}", _remoteEndpoint, ex.Message);
                }
                break;
            }
        }
        await Close();
    }

    public async Task<bool> Close()
    {
        if (Interlocked.Exchange(ref _closed, 1) == 1)
        {
            return false;
        }
        _cancellationTokenSource.Cancel();
        try
        {
            if (_webSocket.State == WebSocketState.Open || _webSocket.State == WebSocketState.CloseReceived)
            {
                await _webSocket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "Closing", CancellationToken.None);
            }
        }
        catch (Exception)
        {
            // the client is already gone
        }
        _webSocket.Dispose();
        ConnectionClosed?.Invoke(this, "Client connection closed");
        return true;
    }

    /// <summary>True while a message to the client is still being sent.</summary>
    public bool Busy()
    {
        return Volatile.Read(ref _pendingSends) > 0;
    }
}
