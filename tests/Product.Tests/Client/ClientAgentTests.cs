using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Pipes;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using ApplicationDataDLL;
using Client;
using Client.CloudBroadcast;
using Client.RemoteControl;
using EduPro.Client;
using EduPro.Client.RemoteControl;
using EduPro.Client.WebRtc;
using GarneRo.Core;
using Newtonsoft.Json.Linq;
using TaltetraClientSVC;
using Xunit;

namespace Product.Tests.Client
{
    /// <summary>A user session's Taltetra application: serves "TaltetraNPU" + id, one message per connection, answered by reply.</summary>
    internal sealed class SessionPipe : IDisposable
    {
        private static int _next = new Random().Next(20000, 60000);
        private readonly List<string> _received = new List<string>();
        private readonly Func<string, string> _reply;
        private readonly Thread _thread;
        private volatile bool _stop;

        public SessionPipe(Func<string, string> reply)
        {
            Id = Interlocked.Increment(ref _next).ToString();
            _reply = reply;
            _thread = new Thread(Serve) { IsBackground = true };
            _thread.Start();
        }

        public string Id { get; }

        public string[] Received
        {
            get { lock (_received) return _received.ToArray(); }
        }

        private void Serve()
        {
            // the next instance is made before the answered one goes, so the pipe keeps listening in between
            var server = NewInstance();
            while (!_stop)
            {
                server.WaitForConnection();
                var next = NewInstance();
                if (_stop) return;
                var buffer = new byte[1 << 16];
                var message = Encoding.UTF8.GetString(buffer, 0, server.Read(buffer, 0, buffer.Length));
                lock (_received) _received.Add(message);
                var reply = Encoding.UTF8.GetBytes(_reply(message));
                server.Write(reply, 0, reply.Length);
                server.Dispose();
                server = next;
            }
        }

        private NamedPipeServerStream NewInstance()
        {
            return new NamedPipeServerStream(PipeConsoleChannel.PipePrefix + Id, PipeDirection.InOut, NamedPipeServerStream.MaxAllowedServerInstances);
        }

        public void Dispose()
        {
            _stop = true;
            try
            {
                using (var wake = new NamedPipeClientStream(".", PipeConsoleChannel.PipePrefix + Id, PipeDirection.InOut))
                    wake.Connect(1000);
            }
            catch (Exception) { }
        }
    }

    internal class RightsFromToken : ITokenAccessRightsRetriever
    {
        public int Reads;

        public Option<clsAccessRight2> ReadAccessRights(string token)
        {
            Reads++;
            return token == "good" ? Option.Some(new clsAccessRight2 { EntityName = "dana", AllowedToControl = true }) : Option.None<clsAccessRight2>();
        }
    }

    public class ClientAgentTests
    {
        private static void WaitFor(Func<bool> condition)
        {
            for (var i = 0; i < 200 && !condition(); i++) Thread.Sleep(25);
            Assert.True(condition());
        }

        private static byte[] Frame(object header, byte[] payload)
        {
            var json = Encoding.UTF8.GetBytes(JObject.FromObject(header).ToString());
            return BitConverter.GetBytes(json.Length).Concat(json).Concat(payload).ToArray();
        }

        private static byte[] ReadExactly(Stream stream, int count)
        {
            var buffer = new byte[count];
            Assert.True(stream.GetAllTheBytes(count, buffer));
            return buffer;
        }

        [Fact]
        public void RequestPumpAnswersDesktopRequestsAsClientResponseAndDrivesTheSession()
        {
            using (var session = new SessionPipe(m => "True"))
            {
                var browser = new WebRtcBrowser(new PipeConsoleChannel(), new PeerMessageRouter(), new FixedSessions(session.Id), new RightsFromToken());
                var pump = new ClientRequestAdapter();
                browser.AddHandlersTo(pump);
                var sent = new List<string>();
                pump.WireUpSendMessage(m => { sent.Add(m); return ""; });

                Assert.True(TaltetraClientSVC.Program.Dispatch(pump, "-1|ClientRequest\u0001StartDesktopSend\u0002" +
                    $"{{\"msgId\":\"m1\",\"ClientId\":\"12\",\"SessionId\":\"{session.Id}\",\"ClientUsername\":\"dana\",\"ConnectionId\":\"c1\"}}"));
                Assert.True(TaltetraClientSVC.Program.Dispatch(pump, "ClientRequest\u0001SetThumbnailSize\u0002{\"msgId\":\"m2\",\"connectionId\":\"c1\",\"width\":320,\"height\":200}"));
                Assert.True(TaltetraClientSVC.Program.Dispatch(pump, "ClientRequest\u0001StopDesktopSend\u0002" +
                    $"{{\"msgId\":\"m3\",\"ClientId\":\"12\",\"SessionId\":\"{session.Id}\",\"ConnectionId\":\"c1\"}}"));
                Assert.False(TaltetraClientSVC.Program.Dispatch(pump, "PING\u0001\u0002x"));

                Assert.Equal(new[] { "StartDesktopSend", "SetThumbnailSize", "StopDesktopSend" }, sent.Select(s => s.Split('\u0001', '\u0002')[1]));
                foreach (var (response, id) in sent.Zip(new[] { "m1", "m2", "m3" }, (s, id) => (s, id)))
                {
                    Assert.StartsWith("ClientResponse\u0001", response);
                    var json = JObject.Parse(response.Substring(response.IndexOf('\u0002') + 1));
                    Assert.Equal(id, json.Value<string>("msgId"));
                    Assert.Equal("OK", json.Value<string>("response"));
                }
                var received = session.Received;
                Assert.Equal(2, received.Length);
                Assert.Matches("^DESKTOPSEND\u0001\u000112\u0002\u0004127\\.0\\.0\\.1\u0004[1-9][0-9]*\u0004", received[0]);
                Assert.EndsWith("\u0004dana\u0004Thumbnails\u0004c1\u0004", received[0]);
                Assert.Equal("DESKTOPSENDSTOP\u0001\u000112\u0002c1", received[1]);
            }
        }

        [Fact]
        public void ConsoleRequestGoesToTheSessionThatOwnsTheClient()
        {
            string ownerId = null;
            using (var other = new SessionPipe(m => m == "WHOAREYOU" ? "{\"SessionId\":\"x\",\"ClientId\":\"5\"}" : "Denied"))
            using (var owner = new SessionPipe(m => m == "WHOAREYOU" ? "{\"SessionId\":\"" + ownerId + "\",\"ClientId\":\"12\"}" : "Allowed"))
            {
                ownerId = owner.Id;
                var channel = new PipeConsoleChannel();
                var ids = new[] { int.Parse(other.Id), int.Parse(owner.Id) };

                var answer = channel.MakeRequest(() => ids, new ConsoleMessage("12", "ISALLOWEDTOACCESSCLIENT", "dana"));
                Assert.True(answer.Success);
                Assert.Equal("Allowed", answer.Data);
                Assert.Equal(new[] { "WHOAREYOU", "ISALLOWEDTOACCESSCLIENT\u000112\u0002dana" }, owner.Received);

                var unknown = channel.MakeRequest(() => ids, new ConsoleMessage("99", "ISALLOWEDTOACCESSCLIENT", "dana"));
                Assert.False(unknown.Success);
                Assert.Equal(new[] { "WHOAREYOU", "WHOAREYOU" }, other.Received);

                channel.SendCommand(() => ids, new ConsoleMessage("12", "CTRLALTDEL", ""));
                Assert.Equal("CTRLALTDEL\u000112\u0002", other.Received.Last());
                Assert.Equal("CTRLALTDEL\u000112\u0002", owner.Received.Last());
                Assert.Equal(new[] { "Denied", "Allowed" }, channel.MakeRequests(() => ids, new ConsoleMessage("12", "GETINFO", "")).Select(r => r.Data));
            }
        }

        [Fact]
        public void PipeMessagesAreBatchedPerPipeAndDesktopSendGoesAtOnce()
        {
            using (var session = new SessionPipe(m => "True"))
            {
                var channel = new PipeConsoleChannel();
                var processor = new MessageBatchProcessor(new ActionMessageSender(channel.WritePipeMessage), 250, 25, 12);
                channel.Batcher = new BatchMessageFilter(processor);

                channel.SendDirect(session.Id, "DESKTOPSEND\u0001\u0002now");
                channel.SendDirect(session.Id, "PING\u0001\u0002a");
                channel.SendDirect(session.Id, "TEXT\u0001\u0002bb");
                channel.SendDirect(session.Id, "LONGMESSAGE\u0001\u0002" + new string('z', 20));
                channel.SendDirect(session.Id, "PONG\u0001\u0002c");
                Assert.Equal(new[] { "DESKTOPSEND\u0001\u0002now" }, session.Received);
                Assert.Equal(4, processor.QueuedMessageCount);

                processor.Process(DateTime.UtcNow);

                var received = session.Received;
                Assert.Equal(4, received.Length);
                Assert.Equal("BATCH\u0001\u00012\u00020007PING\u0001\u0002a0008TEXT\u0001\u0002bb", received[1]);
                Assert.Equal("LONGMESSAGE\u0001\u0002" + new string('z', 20), received[2]);
                var batch = received[3].Split('\u0002');
                Assert.Equal(new[] { "PONG\u0001\u0002c" }, new MessageBatcher().ExtractMessages(batch[0].Split('\u0001'), received[3].Substring(batch[0].Length + 1)));
                Assert.Throws<InvalidOperationException>(() => new MessageBatcher().ExtractMessages(new[] { "BATCH", "", "2" }, "0001a"));
                Assert.Throws<ArgumentException>(() => new MessageBatcher().ExtractMessages(new[] { "BATCH", "2" }, "0001a"));
            }
        }

        [Fact]
        public void PeerMessagesAreRoutedToRemoteControlThumbnailsAndBroadcastReceivers()
        {
            using (var session = new SessionPipe(m => "Allowed"))
            using (var desktopSender = new TcpClient())
            {
                var sessions = new RemoteControlSessionRepository();
                var rights = new RightsFromToken();
                var router = new PeerMessageRouter();
                router.Register(Routing.RemoteControl, new RemoteControlDispatcher(sessions, new PipeConsoleChannel(), new FixedSessions(session.Id), rights, new RemoteControlTokenStore()));
                router.Register(Routing.ThumbnailControl, new ThumbnailControlDispatcher(sessions));
                var broadcast = new CloudBroadcastDispatcher(IPAddress.Loopback);
                broadcast.Start();
                router.Register(Routing.BroadcastImage, broadcast);

                var relayEnd = new TcpListener(IPAddress.Loopback, 0);
                relayEnd.Start();
                desktopSender.Connect(IPAddress.Loopback, ((IPEndPoint)relayEnd.LocalEndpoint).Port);
                desktopSender.ReceiveTimeout = 5000;
                var desktop = new DesktopSession("c1", (p, s, id) => { });
                desktop.AddRemoteControlClient(new RemoteControlClient(relayEnd.AcceptTcpClient()));
                relayEnd.Stop();
                sessions.Add("c1", desktop);

                var keydown = new { type = "keypress", body = new { type = "keydown", key = "a", keyCode = 65 } };
                router.RouteToClient(Frame(new { type = "remotecontrol", id = "c1", clientId = "12", authenticationtoken = "bad", remoteControl = keydown }, new byte[0]));
                router.RouteToClient(Frame(new { type = "remotecontrol", id = "c2", clientId = "12", authenticationtoken = "good", remoteControl = keydown }, new byte[0]));
                router.RouteToClient(Frame(new { type = "remotecontrol", id = "c1", clientId = "12", authenticationtoken = "good", remoteControl = keydown }, new byte[0]));
                router.RouteToClient(Frame(new { type = "remotecontrol", id = "c1", clientId = "12", authenticationtoken = "good",
                    remoteControl = new { type = "specialkeypress", body = new { type = "ctrlaltdel" } } }, new byte[0]));
                router.RouteToClient(new byte[] { 200, 0, 0, 0, 1 });

                var key = new KeyboardMessage(65, true).Payload;
                Assert.Equal(key, ReadExactly(desktopSender.GetStream(), key.Length));
                Assert.Equal(2, rights.Reads);
                Assert.Equal(new[] { "ISALLOWEDTOACCESSCLIENT\u000112\u0002dana", "CTRLALTDEL\u000112\u0002" }, session.Received);

                router.RouteToClient(Frame(new { type = "thumbnail", id = "c1", thumbnail = new { type = "setthumbnailsize", body = new { Width = 160, Height = 90 } } }, new byte[0]));
                router.RouteToClient(Frame(new { type = "thumbnail", id = "c1", thumbnail = new { type = "setthumbnailsize", body = new { Width = 0, Height = 90 } } }, new byte[0]));
                Assert.Equal(160, desktop.ScreenshotSize.Width);

                using (var viewer = new TcpClient("127.0.0.1", int.Parse(broadcast.LocalRelayPort)))
                {
                    var id = Encoding.UTF8.GetBytes("b1");
                    viewer.GetStream().Write(BitConverter.GetBytes(id.Length).Concat(id).ToArray(), 0, 4 + id.Length);
                    var image = new byte[] { 1, 2, 3 };
                    var stream = viewer.GetStream();
                    stream.ReadTimeout = 200;
                    var length = 0;
                    for (var tries = 0; tries < 50 && length == 0; tries++)
                    {
                        router.RouteToClient(Frame(new { type = "broadcastimage", id = "b1" }, image));
                        try { length = BitConverter.ToInt32(ReadExactly(stream, 4), 0); }
                        catch (IOException) { }
                    }
                    Assert.Equal(3, length);
                    Assert.Equal(image, ReadExactly(stream, 3));
                }
            }
        }

        [Fact]
        public void RemoteControlRelayJoinsTheDesktopSenderToItsSessionAndFragmentsFrames()
        {
            using (var session = new SessionPipe(m => "True"))
            {
                var relay = new WebRtcRelayEngine(new TimerWrapperFactory());
                var sessions = new RemoteControlSessionRepository();
                var listener = new RemoteControlListener(relay, new NoUsageReport(), sessions);
                new RemoteControlEngine(relay, new PipeConsoleChannel(), listener).StartDesktopRelay(
                    new GarneRo.Core.Messaging.Models.DesktopSendClient { ClientId = "12", SessionId = session.Id, ClientUsername = "dana", ConnectionId = "c1" });
                Assert.True(sessions.TryGet("c1", out var desktop));

                using (var desktopSender = new TcpClient("127.0.0.1", int.Parse(listener.LocalRelayPort)))
                {
                    var stream = desktopSender.GetStream();
                    void Send(MessageType type, byte[] body) =>
                        stream.Write(BitConverter.GetBytes(body.Length + 4).Concat(BitConverter.GetBytes((uint)type)).Concat(body).ToArray(), 0, body.Length + 8);
                    Send(MessageType.ConnectionId, Encoding.UTF8.GetBytes("c1\0"));
                    var picture = new PictureData { Data = Enumerable.Range(0, 12 + 8 * 4 * 2).Select(i => (byte)i).ToArray() };
                    picture.XPosition = picture.YPosition = 0;
                    picture.Width = picture.ScreenWidth = 8;
                    picture.Height = picture.ScreenHeight = 4;
                    Send(MessageType.PictureData, picture.Data);

                    WaitFor(() => ((DesktopSession)desktop).BigPicture != null);
                    var painted = ((DesktopSession)desktop).BigPicture;
                    Assert.Equal((8, 4), (painted.ScreenWidth, painted.ScreenHeight));
                    Assert.Equal(picture.Data.Skip(12), painted.Data.Skip(12).Take(64));
                    desktop.SendToConsole(new byte[] { 9, 8, 7 });
                    Assert.Equal(new byte[] { 9, 8, 7 }, ReadExactly(stream, 3));
                }
                WaitFor(() => !sessions.TryGet("c1", out _));
            }

            var jpeg = Enumerable.Range(0, 35000).Select(i => (byte)(i % 251)).ToArray();
            var header = new PictureHeader { Width = 640, Height = 400, ScreenWidth = 640, ScreenHeight = 400 };
            var fragments = PictureFragger.GetFragmentationBytes(jpeg, 15000, header, 7).ToList();
            Assert.Equal(new[] { (7, 3, 0), (7, 3, 1), (7, 3, 2) }, fragments.Select(f => ((int)BitConverter.ToUInt16(f, 0), (int)BitConverter.ToUInt16(f, 2), (int)BitConverter.ToUInt16(f, 4))));
            Assert.Equal((int)MessageType.PictureData, BitConverter.ToUInt16(fragments[0], 10));
            Assert.Equal(header.Data, fragments[0].Skip(14).Take(12));
            Assert.Equal(jpeg, fragments[0].Skip(26).Concat(fragments[1].Skip(6)).Concat(fragments[2].Skip(6)));
            Assert.Equal(0.39, PictureFragger.CalculateScale(new PictureData { ScreenWidth = 1000, ScreenHeight = 800 }, new ScreenshotSize { Width = 500, Height = 312 }));
        }

        private class NoUsageReport : IDataUseageReporter
        {
            public void ReportDataSent(List<int> bytesUsed, string connectionId) { }
        }

        [Fact]
        public void BroadcastSessionShowsTheImagesRelayedForItsIdUntilStopped()
        {
            var router = new PeerMessageRouter();
            var broadcast = new CloudBroadcastDispatcher(IPAddress.Loopback);
            broadcast.Start();
            router.Register(Routing.BroadcastImage, broadcast);
            var view = new RecordingView();
            var service = new CloudBroadcastService(new CloudBroadcastSessionFactory(), view);

            service.Start(new IPEndPoint(IPAddress.Loopback, int.Parse(broadcast.LocalRelayPort)), "b1");
            Assert.Equal("b1", service.CurrentSessionId);
            var image = Enumerable.Range(0, 600000).Select(i => (byte)i).ToArray();
            WaitFor(() =>
            {
                router.RouteToClient(Frame(new { type = "broadcastimage", id = "b1" }, image));
                router.RouteToClient(Frame(new { type = "broadcastimage", id = "other" }, new byte[] { 1 }));
                Thread.Sleep(20);
                return view.Images.Count > 0;
            });
            Assert.Equal(image, view.Images.First());
            Assert.True(view.Shown);

            service.Stop();
            Assert.True(view.Closed);
        }

        [Fact]
        public void BroadcastEndsWhenTheRelayClosesItsConnectionAndNotWhenANewOneStarts()
        {
            var relay = new TcpListener(IPAddress.Loopback, 0);
            relay.Start();
            var view = new RecordingView();
            var service = new CloudBroadcastService(new CloudBroadcastSessionFactory(), view);
            service.Start((IPEndPoint)relay.LocalEndpoint, "b1");
            using (var first = relay.AcceptTcpClient())
            {
                ReadExactly(first.GetStream(), 6);
                service.Start((IPEndPoint)relay.LocalEndpoint, "b2");
                view.Closed = false;
                Assert.Equal(0, first.GetStream().Read(new byte[1], 0, 1));
            }
            var accept = relay.AcceptTcpClientAsync();
            Assert.True(accept.Wait(5000));
            using (var second = accept.Result)
            {
                ReadExactly(second.GetStream(), 6);
                Thread.Sleep(200);
                Assert.False(view.Closed);
                second.Client.Shutdown(SocketShutdown.Send);
                WaitFor(() => view.Closed);
            }
            relay.Stop();
        }

        private class RecordingView : ICloudBroadcastView, ICloudBroadcastViewFactory
        {
            public readonly System.Collections.Concurrent.ConcurrentQueue<byte[]> Images = new System.Collections.Concurrent.ConcurrentQueue<byte[]>();
            public bool Shown, Closed;

            public ICloudBroadcastView BuildView(ICloudBroadcastSession session)
            {
                session.ImageReceived += (s, e) => Images.Enqueue(e.Image.Take(e.ImageSize).ToArray());
                return this;
            }

            public void Show() => Shown = true;
            public void Close() => Closed = true;
            public void Invoke(Action action) => action?.Invoke();
        }

        [Fact]
        public void ServerLinkCarriesLengthFramedRequestsAndResponses()
        {
            var server = new TcpListener(IPAddress.Loopback, 0);
            server.Start();
            var pump = new ClientRequestAdapter();
            pump.AddRequestHandler("Echo", (data, responder) => responder.SendResponse(JObject.Parse(data).Value<string>("text")));
            var link = new ServerLink("127.0.0.1", ((IPEndPoint)server.LocalEndpoint).Port);
            pump.WireUpSendMessage(message => link.Send(message) ? "" : null);
            link.MessageReceived += message => TaltetraClientSVC.Program.Dispatch(pump, message);
            link.Start();
            try
            {
                using (var agent = server.AcceptTcpClient())
                {
                    var stream = agent.GetStream();
                    stream.ReadTimeout = 10000;
                    Assert.StartsWith("AUTHENTICATE_L2\u0002", Encoding.UTF8.GetString(ReadExactly(stream, BitConverter.ToInt32(ReadExactly(stream, 4), 0))));
                    var request = Encoding.UTF8.GetBytes("-1|ClientRequest\u0001Echo\u0002{\"msgId\":\"7\",\"text\":\"h\u00e9\"}");
                    stream.Write(BitConverter.GetBytes(request.Length).Concat(request).ToArray(), 0, request.Length + 4);
                    var reply = Encoding.UTF8.GetString(ReadExactly(stream, BitConverter.ToInt32(ReadExactly(stream, 4), 0)));
                    Assert.Equal("ClientResponse\u0001Echo\u0002{\"msgId\":\"7\",\"text\":\"h\u00e9\",\"response\":\"h\u00e9\"}", reply);
                }
            }
            finally
            {
                link.Stop();
                server.Stop();
            }
        }

        [Fact]
        public void NetworkDiscovererListsIpv4OfLiveAdaptersTaltetraFirstWirelessLast()
        {
            var discoverer = new NetworkDiscoverer
            {
                NetworkInterfaces = new FakeInterfaces(
                    new FakeInterface("Wi-Fi", NetworkInterfaceType.Wireless80211, "10.0.0.3"),
                    new FakeInterface("Ethernet", NetworkInterfaceType.Ethernet, "10.0.0.2", "fe80::1"),
                    new FakeInterface("Taltetra Adapter", NetworkInterfaceType.Ethernet, "10.0.0.1"),
                    new FakeInterface("lo", NetworkInterfaceType.Loopback, "127.0.0.1"),
                    new FakeInterface("Unplugged", NetworkInterfaceType.Ethernet, "10.0.0.9") { Status = System.Net.NetworkInformation.OperationalStatus.Down })
            };
            var found = discoverer.GetLocalIPAddresses();
            Assert.Equal(new[] { "10.0.0.1", "10.0.0.2", "10.0.0.3" }, found.Select(a => a.IpAddress));
            Assert.Equal(new[] { (true, false), (false, false), (false, true) }, found.Select(a => (a.IsTaltetra, a.IsWireless)));
            Assert.Equal("00:1A:2B:3C:4D:5E", found[1].MacAddress);
            Assert.Equal(new[] { "10.0.0.3", "10.0.0.2", "10.0.0.1" }, discoverer.GetLocalIPAddresses(false, true).Select(a => a.IpAddress));
        }

        private class FakeInterfaces : NetworkInterfacesWrapper
        {
            private readonly INetworkInterface[] _interfaces;
            public FakeInterfaces(params INetworkInterface[] interfaces) { _interfaces = interfaces; }
            public override IEnumerable<INetworkInterface> GetAllNetworkInterfaces() => _interfaces;
        }

        private class FakeInterface : INetworkInterface
        {
            private readonly string[] _addresses;
            public FakeInterface(string name, NetworkInterfaceType type, params string[] addresses) { Name = name; NetworkInterfaceType = type; _addresses = addresses; }
            public System.Net.NetworkInformation.OperationalStatus Status = System.Net.NetworkInformation.OperationalStatus.Up;
            public string Id => Name;
            public string Name { get; }
            public string Description => Name;
            public System.Net.NetworkInformation.OperationalStatus OperationalStatus => Status;
            public long Speed => 0;
            public bool IsReceiveOnly => false;
            public bool SupportsMulticast => true;
            public NetworkInterfaceType NetworkInterfaceType { get; }
            public IEnumerable<System.Net.NetworkInformation.UnicastIPAddressInformation> UnicastIpAddressInformation() => _addresses.Select(a => new FakeAddress(IPAddress.Parse(a)));
            public System.Net.NetworkInformation.IPInterfaceProperties GetIPProperties() => throw new NotSupportedException();
            public System.Net.NetworkInformation.IPv4InterfaceStatistics GetIPv4Statistics() => throw new NotSupportedException();
            public System.Net.NetworkInformation.IPInterfaceStatistics GetIPStatistics() => throw new NotSupportedException();
            public System.Net.NetworkInformation.PhysicalAddress GetPhysicalAddress() => System.Net.NetworkInformation.PhysicalAddress.Parse("001A2B3C4D5E");
            public bool Supports(System.Net.NetworkInformation.NetworkInterfaceComponent component) => true;
        }

        private class FakeAddress : System.Net.NetworkInformation.UnicastIPAddressInformation
        {
            public FakeAddress(IPAddress address) { Address = address; }
            public override IPAddress Address { get; }
            public override bool IsDnsEligible => true;
            public override bool IsTransient => false;
            public override long AddressPreferredLifetime => 0;
            public override long AddressValidLifetime => 0;
            public override long DhcpLeaseLifetime => 0;
            public override System.Net.NetworkInformation.DuplicateAddressDetectionState DuplicateAddressDetectionState => System.Net.NetworkInformation.DuplicateAddressDetectionState.Preferred;
            public override IPAddress IPv4Mask => IPAddress.Any;
            public override System.Net.NetworkInformation.PrefixOrigin PrefixOrigin => System.Net.NetworkInformation.PrefixOrigin.Manual;
            public override System.Net.NetworkInformation.SuffixOrigin SuffixOrigin => System.Net.NetworkInformation.SuffixOrigin.Manual;
        }

        [Fact]
        public void EnableWebRtcRequestTurnsTheFeatureOnAndAnswersOnceTheRelayPageHasLoaded()
        {
            var toggle = WebRtcToggle.FeatureTogglePath;
            File.Delete(toggle);
            var browser = new WebRtcBrowser(new PipeConsoleChannel(), new PeerMessageRouter(), new FixedSessions("1"), new RightsFromToken());
            try
            {
                var pump = new ClientRequestAdapter();
                browser.AddHandlersTo(pump);
                var sent = new List<string>();
                pump.WireUpSendMessage(m => { sent.Add(m); return ""; });

                Assert.False(WebRtcToggle.IsWebRtcEnabled);
                Assert.True(TaltetraClientSVC.Program.Dispatch(pump, "-1|ClientRequest\u0001EnableWebRtc\u0002{\"msgId\":\"m1\"}"));
                Assert.True(WebRtcToggle.IsWebRtcEnabled);
                Assert.True(TaltetraClientSVC.Program.Dispatch(pump, "-1|ClientRequest\u0001EnableWebRtc\u0002{\"msgId\":\"m2\"}"));
                Assert.Equal(new[] { "m1", "m2" }.Select(id => "ClientResponse\u0001EnableWebRtc\u0002{\"msgId\":\"" + id + "\",\"response\":\"Enabled\"}"), sent);
            }
            finally
            {
                browser.Close(null);
                WebRtcBrowser.Shutdown();
                File.Delete(toggle);
            }
        }

        [Fact]
        public void CloudTokenNamingItsUserByEmailGivesThatConsoleUsersRights()
        {
            var key = new System.Security.Cryptography.RSACryptoServiceProvider(2048);
            var config = Path.GetTempFileName();
            using (var issuer = new OidcIssuer.OidcMetadataServer())
            {
                Product.Tests.CloudClients.MonoTrustStore.Trust(issuer.Certificate);
                issuer.SigningKeys["key-1"] = key.ExportParameters(false);
                // the agent reads the identity provider's settings from its .config: an application domain of its own has them
                File.WriteAllText(config, "<configuration><appSettings>" +
                    $"<add key='SigningKey:MetadataAddress' value='{issuer.MetadataAddress}'/><add key='TokenValidation:Audience' value='agent'/>" +
                    $"<add key='TokenValidation:Issuer' value='{issuer.Issuer}'/></appSettings></configuration>");
                var agent = AppDomain.CreateDomain("agent", null, new AppDomainSetup { ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, ConfigurationFile = config });
                string Token(System.Security.Cryptography.RSA signer) => new System.IdentityModel.Tokens.Jwt.JwtSecurityTokenHandler().CreateEncodedJwt(issuer.Issuer, "agent",
                    new System.Security.Claims.ClaimsIdentity(new[] { new System.Security.Claims.Claim("email", "dana@school.example") }), null, DateTime.UtcNow.AddHours(1), null,
                    new Microsoft.IdentityModel.Tokens.SigningCredentials(new Microsoft.IdentityModel.Tokens.RsaSecurityKey(signer) { KeyId = "key-1" }, "RS256"));
                try
                {
                    agent.SetData("tokens", new[] { Token(key), Token(new System.Security.Cryptography.RSACryptoServiceProvider(2048)) });
                    agent.DoCallBack(() =>
                    {
                        var data = new clsApplicationData { TaltetraSettings = new clsTaltetraSettings() };
                        data.TaltetraSettings.CloudConfiguration.ConsoleAccessRightsDomain = "school.example";
                        data.TaltetraSettings.ConsoleAccessRights.AddAccessRight(new clsAccessRight2 { EntityName = "dana", AllowedToControl = true });
                        var rights = new TokenAccessRightsRetriever(new global::Client.TabControl.TokenValidatorFactory(), new ConsoleUserSearchFactory(data));
                        AppDomain.CurrentDomain.SetData("users", ((string[])AppDomain.CurrentDomain.GetData("tokens"))
                            .Select(token => rights.ReadAccessRights(token).Match(() => "refused", r => r.EntityName)).ToArray());
                    });
                    Assert.Equal(new[] { "dana", "refused" }, (string[])agent.GetData("users"));
                }
                finally
                {
                    AppDomain.Unload(agent);
                    File.Delete(config);
                    Product.Tests.CloudClients.MonoTrustStore.Untrust(issuer.Certificate);
                }
            }
        }

        private class FixedSessions : ISessionProvider
        {
            private readonly int _id;
            public FixedSessions(string id) { _id = int.Parse(id); }
            public IEnumerable<int> GetAllTaltetraSessionIds() => new[] { _id };
        }
    }
}

namespace Product.Tests.Client
{
    using System.Diagnostics;
    using global::Client.ConditionalMonitoring;
    using global::Client.DeviceStats;
    using SharedDataModels.ConditionalMonitoring;

    internal class ManualTimer : ITimerWrapper, ITimerWrapperFactory
    {
        public event Action TimerExpired;
        public TimeSpan Period { get; set; }
        public bool Running;
        public ITimerWrapper CreateTimer(TimeSpan period) { Period = period; return this; }
        public void Start() => Running = true;
        public void Stop() => Running = false;
        public void Fire() => TimerExpired?.Invoke();
    }

    [Collection("WMI data file")]
    public class ClientAgentRulesTests
    {
        [Fact]
        public void AccessChecksFollowGroupsUsersAndMonitoredIpRanges()
        {
            var rights = new clsConsoleAccessRights();
            rights.AddAccessRight(new clsAccessRight2 { EntityName = Environment.UserName, GroupsConsoleCanAccess = { new clsGroupsAccess { GroupName = "Year 7" } } });
            rights.AddAccessRight(new clsAccessRight2 { EntityName = "Dana" });
            Assert.True(ConsoleAccessChecker.CurrentUserHasAccessToGroup(rights, "Year 7"));
            Assert.False(ConsoleAccessChecker.CurrentUserHasAccessToGroup(rights, "Year 8"));
            Assert.False(ConsoleAccessChecker.CurrentUserHasAccessToGroup(new clsConsoleAccessRights(), "Year 7"));
            rights.EveryonHasFullAccess = true;
            Assert.True(ConsoleAccessChecker.CurrentUserHasAccessToGroup(rights, "Year 8"));

            var settings = new clsTaltetraSettings { ConsoleAccessRights = rights };
            settings.CloudConfiguration.ConsoleAccessRightsDomain = "school.example";
            var search = new ConsoleUserSearch(rights, settings);
            Assert.True(search.IsExistingUser("dana@School.example"));
            Assert.Equal("dana", search.FindConsoleUsername("dana@school.example"));
            Assert.Equal("Dana", ((clsAccessRight2)search.FindAccessRights("DANA@school.example")).EntityName);
            Assert.False(search.IsExistingUser("dana@other.example"));

            var ranges = new Settings { IpRanges = { new IpRange { Start = "10.0.0.10", End = "10.0.1.5" } } };
            Assert.True(new ConditionalMonitoring(ranges, () => new[] { IPAddress.Parse("10.0.0.200") }).ShouldMonitor());
            Assert.False(new ConditionalMonitoring(ranges, () => new[] { IPAddress.Parse("10.0.1.6") }).ShouldMonitor());
            Assert.False(new ConditionalMonitoring(ranges, () => new IPAddress[0]).ShouldMonitor());
            ranges.FallbackAction = FallbackAction.Monitor;
            Assert.True(new ConditionalMonitoring(ranges, () => new IPAddress[0]).ShouldMonitor());
            Assert.True(new ConditionalMonitoring(new Settings(), () => new[] { IPAddress.Parse("192.168.0.1") }).ShouldMonitor());
        }

        [Fact]
        public void DeviceStatsAreSentEveryMinute()
        {
            var timer = new ManualTimer();
            var sent = new List<string>();
            var reporter = new DeviceStatsReporter(new[] { new DeviceStorageSource(new DriveInfoFactory()) }, timer,
                new MessageSender((message, wait, timeToWait, code) => { sent.Add(message); return ""; }));
            reporter.Start();
            Assert.Equal(TimeSpan.FromMinutes(1), timer.Period);
            timer.Fire();
            reporter.Stop();
            Assert.False(timer.Running);

            var parts = sent.Single().Split('\u0002');
            Assert.Equal("DEVICESTATS", parts[0]);
            var drive = JObject.Parse(parts[1])["DriveStats"];
            Assert.True(drive.Value<long>("Capacity") > 0);
            Assert.InRange(drive.Value<long>("FreeSpace"), 0, drive.Value<long>("Capacity"));
        }

        [Fact]
        public void CtrlAltDelIsBlockedThroughTheLoginPeriodWithShortUnlocksAndAllowedAfter()
        {
            var state = Path.GetTempFileName();
            Environment.SetEnvironmentVariable("TALTETRA_SAS_STATE", state);
            try
            {
                var cad = new global::Client.CADAccess.CadAccessDisabler(new global::Client.CADAccess.CadAccessToggler(), new global::Client.CADAccess.DelayedTaskExecutor());
                cad.LoginFriendlyDisableCad(new global::Client.CADAccess.CadAccessBlockerConfiguration
                {
                    Enabled = true,
                    LoginPeriod = TimeSpan.FromMilliseconds(150),
                    EnabledInterruptDuration = TimeSpan.FromMilliseconds(30),
                    TimeBetweenInterrupts = TimeSpan.FromMilliseconds(30)
                });
                for (var i = 0; i < 200 && File.ReadAllLines(state).Length < 21; i++) Thread.Sleep(25);
                Thread.Sleep(200);
                var changes = File.ReadAllLines(state).Where((line, i) => i % 3 == 0).ToArray();
                Assert.Equal(new[] { "disabled", "enabled", "disabled", "enabled", "disabled", "enabled", "disabled" }, changes);

                cad.AllowCad();
                Assert.Equal(new[] { "enabled", "enabled", "enabled" }, File.ReadAllLines(state).Skip(21));
            }
            finally
            {
                Environment.SetEnvironmentVariable("TALTETRA_SAS_STATE", null);
                File.Delete(state);
            }
        }

        [Fact]
        public void PolicyEmailActionsOfTheMatchingPolicyAndTheGroupAddTheirAddressesAtTheSeverity()
        {
            var policy = new PolicyEngine.ActionablePolicy("Games", Guid.NewGuid())
            {
                Actions = new[]
                {
                    new PolicyEngine.PolicyAction("email", "Severe") { ActionParameters = "head@school.example" },
                    new PolicyEngine.PolicyAction("email", "Minor") { ActionParameters = "tutor@school.example" },
                    new PolicyEngine.PolicyAction("screenshot", "Severe") { ActionParameters = "x" }
                }
            };
            var group = new PolicyEngine.GroupActions("Year 7")
            {
                ActionablePolicies = new[] { new PolicyEngine.ActionablePolicy("Games", null) { Actions = new[] { new PolicyEngine.PolicyAction("email", "Severe") { ActionParameters = "wrong@school.example" } } }, policy },
                ActionsForAllPolicies = new[] { new PolicyEngine.PolicyAction("email", "Severe") { ActionParameters = "it@school.example" } }
            };
            var log = new clsLog();
            new GroupActionsForPolicyCommand(group, log, new CaptureContext { PolicyName = "Games", PolicyGuid = policy.PolicyGUID, Severity = Definitions.SeverityLevel.Red }).Execute();
            Assert.Equal("head@school.example;it@school.example", log.ViolationEmailAlert);

            var byName = new clsLog();
            new GroupActionsForPolicyCommand(group, byName, new CaptureContext { PolicyName = "Games", Severity = Definitions.SeverityLevel.Minor }).Execute();
            Assert.Equal("", byName.ViolationEmailAlert);
        }

        [Fact]
        public void PatchFilesAreDownloadedPlainGzippedAndEncrypted()
        {
            var patch = Enumerable.Range(0, 5000).Select(i => (byte)(i * 7)).ToArray();
            var aes = new System.Security.Cryptography.AesCryptoServiceProvider();
            var encrypted = aes.CreateEncryptor().TransformFinalBlock(patch, 0, patch.Length);
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var prefix = $"http://127.0.0.1:{((IPEndPoint)probe.LocalEndpoint).Port}/";
            probe.Stop();
            var server = new HttpListener { Prefixes = { prefix } };
            server.Start();
            var serving = new Thread(() =>
            {
                while (server.IsListening)
                {
                    HttpListenerContext context;
                    try { context = server.GetContext(); } catch (Exception) { return; }
                    var path = context.Request.Url.AbsolutePath;
                    context.Response.StatusCode = path == "/missing" ? 404 : 200;
                    var body = path == "/patch.enc" ? encrypted : patch;
                    if (path == "/patch.gz")
                    {
                        context.Response.AddHeader("Content-Encoding", "gzip");
                        using (var gzip = new System.IO.Compression.GZipStream(context.Response.OutputStream, System.IO.Compression.CompressionMode.Compress))
                            gzip.Write(body, 0, body.Length);
                    }
                    else if (path != "/missing") context.Response.OutputStream.Write(body, 0, body.Length);
                    context.Response.Close();
                }
            }) { IsBackground = true };
            serving.Start();
            var file = Path.GetTempFileName();
            try
            {
                var getter = new global::Client.Patch.HttpGetFile();
                Assert.True(getter.GetFile(prefix + "patch.msp", file));
                Assert.Equal(patch, File.ReadAllBytes(file));
                Assert.True(getter.GetFile(prefix + "patch.gz", file));
                Assert.Equal(patch, File.ReadAllBytes(file));
                Assert.True(getter.GetEncrptedFile(prefix + "patch.enc", file, aes.Key, aes.IV));
                Assert.Equal(patch, File.ReadAllBytes(file));
                Assert.False(getter.GetFile(prefix + "missing", file));
            }
            finally
            {
                server.Stop();
                File.Delete(file);
            }
        }

        [Fact]
        public void RegistrySettingsDriveDumpFilesBrowserEmulationAndTheDotNetCheck()
        {
            const string settings = @"SOFTWARE\WOW6432Node\Taltetra Solutions Ltd\TaltetraV3";
            const string dumps = @"SOFTWARE\Microsoft\Windows\Windows Error Reporting\LocalDumps\TaltetraClientSVC.exe";
            const string ie = @"SOFTWARE\Microsoft\Internet Explorer";
            const string emulation = ie + @"\Main\FeatureControl\FEATURE_BROWSER_EMULATION";
            const string ndp = @"SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full";
            var local = Microsoft.Win32.Registry.LocalMachine;
            try
            {
                using (var key = local.CreateSubKey(settings)) key.SetValue("NumberOfDumpFilesToKeep", "3");
                new global::Client.DumpFiles.DumpFileCreationController().HandleExe("TaltetraClientSVC.exe");
                using (var key = local.OpenSubKey(dumps))
                    Assert.Equal((3, 2), ((int)key.GetValue("DumpCount"), (int)key.GetValue("DumpType")));
                using (var key = local.CreateSubKey(settings)) key.SetValue("NumberOfDumpFilesToKeep", "0");
                new global::Client.DumpFiles.DumpFileCreationController().HandleExe("TaltetraClientSVC.exe");
                Assert.Null(local.OpenSubKey(dumps));

                using (var key = local.CreateSubKey(ie)) { key.SetValue("version", "9.11.19041.0"); key.SetValue("svcVersion", "11.789.19041.0"); }
                local.CreateSubKey(emulation).Close();
                BrowserEmulation.SetWinformsBrowserToLatestInternetExplorer("TaltetraClientSVC.exe");
                using (var key = local.OpenSubKey(emulation)) Assert.Equal(11000, key.GetValue("TaltetraClientSVC.exe"));

                local.DeleteSubKeyTree(ndp, false);
                Assert.False(DotNetVersion.IsDotNet46Installed());
                using (var key = local.CreateSubKey(ndp)) key.SetValue("Release", 393295);
                Assert.True(DotNetVersion.IsDotNet46Installed());
            }
            finally
            {
                foreach (var key in new[] { settings, dumps, ie, ndp }) local.DeleteSubKeyTree(key, false);
            }
        }

        [Fact]
        public void ApplicationBlockEndsStartedAppsThatAreNotAllowed()
        {
            var blocked = Process.Start(new ProcessStartInfo("sleep", "30") { UseShellExecute = false });
            var allowed = Process.Start(new ProcessStartInfo("sleep", "30") { UseShellExecute = false });
            var file = Path.GetTempFileName();
            try
            {
                var session = Process.GetCurrentProcess().SessionId;
                string Start(Process p, string name) =>
                    $"<Instance class='Win32_ProcessStartTrace'><Property name='SessionID' type='uint32'>{session}</Property>" +
                    $"<Property name='ProcessID' type='uint32'>{p.Id}</Property><Property name='ProcessName'>{name}</Property></Instance>" +
                    $"<Instance class='Win32_Process'><Property name='ProcessId' type='uint32'>{p.Id}</Property><Property name='ExecutablePath'>/bin/{name}</Property></Instance>";
                File.WriteAllText(file, "<Wmi>" + Start(blocked, "game.exe") + Start(allowed, "word.exe") + "</Wmi>");
                Environment.SetEnvironmentVariable("WMI_DATA_FILE", file);
                var asked = new List<string>();
                var block = new ApplicationBlock((name, path) => { lock (asked) asked.Add(name + "|" + path); return name == "word.exe"; });

                block.Enable(true);
                Assert.True(blocked.WaitForExit(10000));
                SpinWait.SpinUntil(() => { lock (asked) return asked.Count == 2; }, 10000);
                block.Enable(false);

                Assert.False(allowed.HasExited);
                lock (asked) Assert.Equal(new[] { "game.exe|/bin/game.exe", "word.exe|/bin/word.exe" }, asked);
            }
            finally
            {
                Environment.SetEnvironmentVariable("WMI_DATA_FILE", null);
                File.Delete(file);
                foreach (var p in new[] { blocked, allowed }) if (!p.HasExited) p.Kill();
            }
        }
    }
}
