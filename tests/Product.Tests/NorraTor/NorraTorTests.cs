using Microsoft.Extensions.Logging.Abstractions;
using NorraTor.Comms.Connections;
using NorraTor.Comms.Connections.Client;
using NorraTor.Comms.Connections.Console;
using NorraTor.Comms.Messages;
using NorraTor.Comms.Messages.Enums;
using NorraTor.Comms.Messages.Payloads;
using NorraTor.Comms.WebSockets;
using System;
using System.Collections.Concurrent;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Net.WebSockets;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
using Xunit;

namespace Product.Tests.NorraTor
{
    public class NorraTorTests
    {
        private const string Key = "000102030405060708090a0b0c0d0e0f";
        private const string Iv = "f0e0d0c0b0a090807060504030201000";
        private static readonly TimeSpan Timeout = TimeSpan.FromSeconds(10);

        private static int FreePort()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            var port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        private class Accepted : IConnectionManagerFactory
        {
            public readonly BlockingCollection<WebSocket> Sockets = new BlockingCollection<WebSocket>();

            public ConnectionManager CreateConnection(WebSocket webSocket, Uri uri)
            {
                Sockets.Add(webSocket);
                return null;
            }
        }

        private static ConnectionManagerFactory Factory() => new ConnectionManagerFactory(
            NullLogger<ConnectionManager>.Instance, NullLogger<ClientConnection>.Instance,
            NullLogger<ConsoleProxyConnection>.Instance, NullLogger<ConsoleProxyConnectionManager>.Instance);

        // The console's side of the TCP protocol: AES frames with a 4-byte length in front.
        private class ConsolePeer : IDisposable
        {
            public readonly TcpListener Listener = new TcpListener(IPAddress.Loopback, 0);
            private System.Net.Sockets.TcpClient _client;
            private NetworkStream _stream;
            private readonly Aes _aes = Aes.Create();

            public ConsolePeer()
            {
                _aes.Key = Hex(Key);
                _aes.IV = Hex(Iv);
                Listener.Start();
            }

            public int Port => ((IPEndPoint)Listener.LocalEndpoint).Port;

            public void AcceptAndHandshake()
            {
                var accepting = Listener.AcceptTcpClientAsync();
                Assert.True(accepting.Wait(Timeout), "The bridge did not connect.");
                _client = accepting.Result;
                _client.ReceiveTimeout = (int)Timeout.TotalMilliseconds;
                _stream = _client.GetStream();
                try
                {
                    Assert.Equal(4, Read().Length);
                    Write(BitConverter.GetBytes(1000));
                    Assert.Equal((1000 ^ 77) + 34, BitConverter.ToInt32(Read(), 0));
                }
                catch
                {
                    _client.Close();
                    throw;
                }
            }

            public byte[] Read()
            {
                var size = BitConverter.ToInt32(ReadExactly(4), 0);
                var cipher = ReadExactly(size);
                using (var d = _aes.CreateDecryptor())
                    return d.TransformFinalBlock(cipher, 0, cipher.Length);
            }

            public byte[] ReadExactly(int count)
            {
                var buffer = new byte[count];
                for (int offset = 0, read; offset < count; offset += read)
                    if ((read = _stream.Read(buffer, offset, count - offset)) == 0)
                        throw new EndOfStreamException();
                return buffer;
            }

            public void Write(byte[] data)
            {
                byte[] cipher;
                using (var e = _aes.CreateEncryptor())
                    cipher = e.TransformFinalBlock(data, 0, data.Length);
                _stream.Write(BitConverter.GetBytes(cipher.Length), 0, 4);
                _stream.Write(cipher, 0, cipher.Length);
            }

            public void Dispose()
            {
                _client?.Close();
                Listener.Stop();
            }
        }

        private static byte[] Hex(string hex) =>
            Enumerable.Range(0, hex.Length / 2).Select(i => Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray();

        private static byte[] ConsoleMessage(ConsoleMessageType type, params short[] values)
        {
            var data = new byte[8 + values.Length * 2];
            BitConverter.GetBytes(data.Length).CopyTo(data, 0);
            BitConverter.GetBytes((int)type).CopyTo(data, 4);
            for (var i = 0; i < values.Length; i++)
                BitConverter.GetBytes(values[i]).CopyTo(data, 8 + i * 2);
            return data;
        }

        // A PICTUREDATA rectangle of one RGB555 colour.
        private static byte[] Picture(short x, short y, short w, short h, short sw, short sh, ushort rgb555) =>
            ConsoleMessage(ConsoleMessageType.PICTUREDATA,
                new[] { x, y, w, h, sw, sh }.Concat(Enumerable.Repeat((short)rgb555, w * h)).ToArray());

        private static async Task<ClientWebSocket> ConnectClient(int port)
        {
            var ws = new ClientWebSocket();
            await ws.ConnectAsync(new Uri($"ws://127.0.0.1:{port}/"), new CancellationTokenSource(Timeout).Token);
            return ws;
        }

        private static Task SendText(WebSocket ws, string text) =>
            ws.SendAsync(new ArraySegment<byte>(Encoding.UTF8.GetBytes(text)), WebSocketMessageType.Text, true, CancellationToken.None);

        private static Task SendCommand(WebSocket ws, string command, object payload) =>
            SendText(ws, JsonSerializer.Serialize(new Message(command, JsonSerializer.Serialize(payload), false)));

        private static async Task<string> ReceiveText(WebSocket ws)
        {
            var ms = new MemoryStream();
            var buffer = new byte[8192];
            WebSocketReceiveResult result;
            do
            {
                result = await ws.ReceiveAsync(new ArraySegment<byte>(buffer), new CancellationTokenSource(Timeout).Token);
                ms.Write(buffer, 0, result.Count);
            } while (!result.EndOfMessage);
            return result.MessageType == WebSocketMessageType.Close ? null : Encoding.UTF8.GetString(ms.ToArray());
        }

        private static async Task<JsonElement> ReceivePayload(WebSocket ws, string command)
        {
            var message = JsonSerializer.Deserialize<Message>(await ReceiveText(ws));
            Assert.Equal(command, message.Command);
            Assert.True(message.IsProxy);
            return JsonDocument.Parse(message.Payload).RootElement;
        }

        private static DesktopSend Desktop(int port) =>
            new DesktopSend(3, new[] { "127.0.0.1" }, port, Key, Iv, 1.0, "teacher", true);

        [Fact]
        public async Task Bridge_ConnectsConsole_RelaysThumbnailFramesMouseAndKeys()
        {
            using (var peer = new ConsolePeer())
            {
                var server = new WebSocketServer(NullLogger<WebSocketServer>.Instance, Factory(), "127.0.0.1", 0);
                await server.Start();
                try
                {
                    var ws = await ConnectClient(server.Port);
                    await SendCommand(ws, "ConnectToConsole", Desktop(peer.Port));
                    peer.AcceptAndHandshake();

                    await SendCommand(ws, "Thumbnail", new { Width = 2, Height = 1, ThumbnailData = "data:image/jpeg;base64,AQID" });
                    var thumb = peer.Read();
                    Assert.Equal((int)ConsoleMessageType.PICTUREDATA, BitConverter.ToInt32(thumb, 4));
                    Assert.Equal(2, BitConverter.ToInt16(thumb, 12));
                    Assert.Equal(1, BitConverter.ToInt16(thumb, 14));
                    Assert.Equal(new byte[] { 1, 2, 3 }, thumb.Skip(20).ToArray());

                    peer.Write(Picture(0, 0, 8, 4, 8, 4, 0x7C00));
                    var frame = await ReceivePayload(ws, "BroadcastFrame");
                    Assert.Equal(8, frame.GetProperty("ScreenWidth").GetInt32());
                    var imageData = frame.GetProperty("ImageData").GetString();
                    Assert.StartsWith("data:image/jpeg;base64,", imageData);
                    using (var bitmap = new Bitmap(new MemoryStream(Convert.FromBase64String(imageData.Split(',')[1]))))
                    {
                        Assert.Equal(new Size(8, 4), bitmap.Size);
                        var pixel = bitmap.GetPixel(3, 2);
                        Assert.True(pixel.R > 200 && pixel.G < 60 && pixel.B < 60, pixel.ToString());
                    }

                    peer.Write(ConsoleMessage(ConsoleMessageType.MOUSEOPERATION, 0x0004, 0, 120, 45, 0));
                    var mouse = await ReceivePayload(ws, "RemoteCtrlMouseCommand");
                    Assert.Equal((int)MouseEventType.LeftClickUp, mouse.GetProperty("Type").GetInt32());
                    Assert.Equal(120, mouse.GetProperty("XPosition").GetInt32());
                    Assert.Equal(45, mouse.GetProperty("YPosition").GetInt32());

                    foreach (var keyDown in new short[] { 0x41, 0x10, 0x31, 0x08 })
                        peer.Write(ConsoleMessage(ConsoleMessageType.KEYBDOPERATION, 1, keyDown));
                    var keys = new[] { "a", "", "!", " " };
                    foreach (var key in keys)
                        Assert.Equal(key, (await ReceivePayload(ws, "RemoteCtrlKeyCommand")).GetProperty("Key").GetString());

                    // The client dropping without a close handshake ends the console connection.
                    ws.Abort();
                    Assert.Throws<EndOfStreamException>(() => peer.ReadExactly(1));
                }
                finally
                {
                    await server.Stop();
                }
            }
        }

        [Fact]
        public async Task Thumbnail_WithoutConsole_AnswersStopThumbnails()
        {
            var server = new WebSocketServer(NullLogger<WebSocketServer>.Instance, Factory(), "127.0.0.1", 0);
            await server.Start();
            try
            {
                var ws = await ConnectClient(server.Port);
                await SendCommand(ws, "ConnectToConsole", Desktop(FreePort()));
                await SendCommand(ws, "Thumbnail", new { Width = 1, Height = 1, ThumbnailData = "data:image/jpeg;base64,AQ==" });
                var message = JsonSerializer.Deserialize<Message>(await ReceiveText(ws));
                Assert.Equal("StopThumbnails", message.Command);
                Assert.Equal("", message.Payload);
            }
            finally
            {
                await server.Stop();
            }
        }

        [Fact]
        public async Task Server_RefusesPlainHttpRequest()
        {
            var server = new WebSocketServer(NullLogger<WebSocketServer>.Instance, new Accepted(), "127.0.0.1", 0);
            await server.Start();
            try
            {
                using (var http = new HttpClient { Timeout = Timeout })
                    Assert.Equal(HttpStatusCode.BadRequest, (await http.GetAsync($"http://127.0.0.1:{server.Port}/")).StatusCode);
            }
            finally
            {
                await server.Stop();
            }
        }

        [Fact]
        public async Task ClientConnection_JoinsFragments_Sends_AndCloses()
        {
            var accepted = new Accepted();
            var server = new WebSocketServer(NullLogger<WebSocketServer>.Instance, accepted, "127.0.0.1", 0);
            await server.Start();
            try
            {
                var ws = await ConnectClient(server.Port);
                Assert.True(accepted.Sockets.TryTake(out var serverSocket, Timeout));

                var connection = new ClientConnection(NullLogger<ClientConnection>.Instance, serverSocket, new Uri("ws://127.0.0.1/"));
                var received = new BlockingCollection<string>();
                var closed = new ManualResetEventSlim();
                connection.MessageReceived += (s, m) => received.Add(m);
                connection.ConnectionClosed += (s, r) => closed.Set();
                var listening = connection.ListenForMessages();

                await ws.SendAsync(new ArraySegment<byte>(Encoding.UTF8.GetBytes("{\"Comm")), WebSocketMessageType.Text, false, CancellationToken.None);
                await SendText(ws, "and\":1}");
                Assert.True(received.TryTake(out var text, Timeout));
                Assert.Equal("{\"Command\":1}", text);

                await connection.Send("StopThumbnails", new KeyEvent("x", false), true);
                Assert.Equal("{\"Command\":\"StopThumbnails\",\"Payload\":\"{\\u0022Key\\u0022:\\u0022x\\u0022,\\u0022IsBackspace\\u0022:false}\",\"IsProxy\":true}",
                    await ReceiveText(ws));

                // Sends that each start before the last one ends, on a socket that takes one at a time (Mono's ClientWebSocket).
                var quick = await ConnectClient(server.Port);
                Assert.True(accepted.Sockets.TryTake(out var quickServerSocket, Timeout));
                var quickConnection = new ClientConnection(NullLogger<ClientConnection>.Instance, quick, new Uri("ws://127.0.0.1/"));
                var sends = await Task.Run(() => Enumerable.Range(0, 400).Select(i => quickConnection.Send("RemoteCtrlKeyCommand", new KeyEvent(new string('k', i * 30), false), true)).ToArray());
                for (var i = 0; i < sends.Length; i++)
                    Assert.Equal(i * 30, JsonDocument.Parse(JsonSerializer.Deserialize<Message>(await ReceiveText(quickServerSocket)).Payload).RootElement.GetProperty("Key").GetString().Length);
                await Task.WhenAll(sends);

                await ws.CloseAsync(WebSocketCloseStatus.NormalClosure, "bye", new CancellationTokenSource(Timeout).Token);
                Assert.True(closed.Wait(Timeout));
                Assert.Same(listening, await Task.WhenAny(listening, Task.Delay(Timeout)));
            }
            finally
            {
                await server.Stop();
            }
        }

        [Fact]
        public async Task ConsoleProxyConnectionManager_HandshakesSendsReceivesLargeFramesAndStops()
        {
            using (var peer = new ConsolePeer())
            {
                var manager = new ConsoleProxyConnectionManager(NullLogger<ConsoleProxyConnectionManager>.Instance, NullLogger<ConsoleProxyConnection>.Instance);
                var received = new BlockingCollection<byte[]>();
                manager.dataReceived += (s, d) => received.Add(d);

                var console = Task.Run(() => peer.AcceptAndHandshake());
                manager.ConnectToConsole(Desktop(peer.Port));
                await console;

                Assert.True(manager.SendThumbnail(new EdProThumbnail(new byte[] { 9, 8 }, 1, 1)));
                Assert.Equal(new byte[] { 9, 8 }, peer.Read().Skip(20).ToArray());

                var big = Enumerable.Range(0, 200000).Select(i => (byte)(i * 7)).ToArray();
                peer.Write(big);
                Assert.True(received.TryTake(out var data, Timeout));
                Assert.Equal(big, data.Take(big.Length).ToArray());

                manager.Stop();
                Assert.Throws<EndOfStreamException>(() => peer.ReadExactly(1));
                Assert.False(manager.SendThumbnail(new EdProThumbnail(new byte[] { 1 }, 1, 1)));
            }
        }

        [Fact]
        public void BitmapAssembler_PaintsEachPieceAtItsPlace()
        {
            var assembler = new BitmapAssembler();
            Assert.Null(assembler.GetFrame());
            assembler.ProcessMessage(Picture(0, 0, 8, 8, 16, 8, 0x001F));
            assembler.ProcessMessage(Picture(8, 0, 8, 8, 16, 8, 0x03E0));

            var frame = assembler.GetFrame();
            using (var bitmap = new Bitmap(new MemoryStream(Convert.FromBase64String(frame.Split(',')[1]))))
            {
                Assert.Equal(new Size(16, 8), bitmap.Size);
                var left = bitmap.GetPixel(2, 4);
                var right = bitmap.GetPixel(13, 4);
                Assert.True(left.B > 200 && left.G < 60, left.ToString());
                Assert.True(right.G > 200 && right.B < 60, right.ToString());
            }
        }
    }
}
