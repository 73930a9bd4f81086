/*
 * Wraps one accepted WebSocket. ListenForMessages joins frames into whole UTF-8 strings and raises
 * MessageReceived for each one. Send writes outgoing text one message at a time under a semaphore.
 * Close is the single exit path: it cancels the listen loop, attempts the close handshake,
 * disposes the socket and raises ConnectionClosed. It runs when the peer closes, when a receive
 * fails, or when a caller asks.
 */
using NorraTor.Comms.Messages;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Net.WebSockets;
using System.Text;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;

namespace NorraTor.Comms.Connections.Client
{
    internal class ClientConnection
    {
        private readonly ILogger<ClientConnection> _logger;
        private readonly WebSocket _webSocket;
        private readonly Uri _uri;
        private readonly CancellationTokenSource _cancellationTokenSource;
        /// <summary>
        /// WebSocket allows only one send in flight, so every Send waits on this one-slot
        /// semaphore. Concurrent callers queue up instead of interleaving frames.
        /// </summary>
        private readonly SemaphoreSlim _sendLock = new SemaphoreSlim(1, 1);

        internal ClientConnection(ILogger<ClientConnection> logger, WebSocket webSocket, Uri uri)
        {
            _logger = logger;
            this._cancellationTokenSource = new CancellationTokenSource();
            _webSocket = webSocket;
            _uri = uri;
        }

        public event EventHandler<string> MessageReceived;
        public event EventHandler<string> ConnectionClosed;

        public async Task ListenForMessages()
        {
            var cancellationToken = _cancellationTokenSource.Token;

            // Bytes of a message that spans several frames collect here until EndOfMessage. For
            // example, a 10,000-byte message read through the 4096-byte buffer arrives as 4096 +
            // 4096 + 1808.
            List<byte> currentMessage = new List<byte>();
            while (!cancellationToken.IsCancellationRequested)
            {
                try
                {
                    byte[] buffer = new byte[4096];
                    var result = await _webSocket.ReceiveAsync(new ArraySegment<byte>(buffer), cancellationToken);

                    if (result.MessageType == WebSocketMessageType.Close)
                    {
                        // Close cancels the token, and break leaves the loop at once rather than
                        // touching the disposed socket again.
                        await Close();
                        break;
                    }
                    currentMessage.AddRange(buffer.AsSpan(0, result.Count).ToArray());

                    if (result.EndOfMessage)
                    {
                        // Any message type other than Close, binary included, is decoded as UTF-8
                        // once its final fragment has arrived.
                        var message = Encoding.UTF8.GetString(currentMessage.ToArray(), 0, currentMessage.Count);
                        await HandleMessage(message);
                        currentMessage.Clear();
                    }
                }
                catch (Exception)
                {
                    _logger.LogWarning($"Connection error. Client disconnected? ({_uri})");
                    currentMessage.Clear();
                    // Close cancels the token, so the while condition ends the loop after this
                    // iteration.
                    await this.Close();
                }
            }
        }

        private async Task HandleMessage(string message)
        {
            this.MessageReceived?.Invoke(this, message);
        }

        public async Task Send(string message)
        {
            await _sendLock.WaitAsync();
            try
            {
                await _webSocket.SendAsync(new ArraySegment<byte>(System.Text.Encoding.UTF8.GetBytes(message)), WebSocketMessageType.Text, true, CancellationToken.None);
            }
            finally
            {
                _sendLock.Release();
            }
        }

        public async Task Send(string command, object payload, bool isProxyMessage = false)
        {
            // The payload becomes its own JSON string, which is then nested as a string field
            // inside Message, so the receiver has to deserialize twice. A null payload becomes the
            // empty string.
            var jsonPayload = payload != null ? JsonSerializer.Serialize(payload) : "";
            var messageJson = JsonSerializer.Serialize(new Message(command, jsonPayload, isProxyMessage));

            await Send(messageJson);
        }

        public async Task Close()
        {
            // Cancelling first stops ListenForMessages from issuing another receive on a socket
            // that is about to be disposed.
            this._cancellationTokenSource.Cancel();
            try
            {
                // CancellationToken.None is used so the handshake is not cut short by the token
                // that was just cancelled.
                await _webSocket.CloseAsync(WebSocketCloseStatus.NormalClosure, "Closing", CancellationToken.None);
            }
            catch (Exception)
            {
                _logger.LogInformation($"Connection already broken, closed without handshake ({_uri})");
            }
            _webSocket.Dispose();

            this.ConnectionClosed?.Invoke(this, "ConnectionManager closed");
        }
    }
}
