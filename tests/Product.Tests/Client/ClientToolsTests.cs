using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Client.CloudBroadcast;
using EduPro.Client;
using EduPro.Client.RemoteControl;
using EduPro.Client.WebRtc;
using Xunit;

namespace Product.Tests.Client
{
    public class ClientToolsTests
    {
        private class RecordingRelay : IWebRtcRelay
        {
            public readonly ConcurrentQueue<byte[]> Sent = new ConcurrentQueue<byte[]>();
            public Action<ClientInstance, string> ConnectionClosed { get; set; }
            public Task SendData(string connectionId, byte[] data) { Sent.Enqueue(data); return Task.CompletedTask; }
            public Task SendMessage(string connectionId, WebRtcHeader header, string message) => Task.CompletedTask;
            public void AddHandlersTo(IClientRequestPump pump) { }
            public void Dispose() { }
        }

        private class NoUsageReport : IDataUseageReporter
        {
            public void ReportDataSent(List<int> bytesUsed, string connectionId) { }
        }

        [Fact]
        public void DesktopFramesAreForwardedAsJpegScaledToTheThumbnail()
        {
            var relay = new RecordingRelay();
            var listener = new RemoteControlListener(relay, new NoUsageReport(), new RemoteControlSessionRepository());
            listener.StoreKeyForIncomingConnection("c1", AesKey.GenerateRemoteControlKey());
            var picture = new PictureData { Data = new byte[12 + 1000 * 624 * 2] };
            picture.Width = picture.ScreenWidth = 1000;
            picture.Height = picture.ScreenHeight = 624;
            for (var i = 12; i < picture.Data.Length; i += 2) picture.Data[i + 1] = 0x7C; // RGB555 red

            using (var desktopSender = new TcpClient("127.0.0.1", int.Parse(listener.LocalRelayPort)))
            {
                var stream = desktopSender.GetStream();
                void Send(MessageType type, byte[] body) =>
                    stream.Write(BitConverter.GetBytes(body.Length + 4).Concat(BitConverter.GetBytes((uint)type)).Concat(body).ToArray(), 0, body.Length + 8);
                Send(MessageType.ConnectionId, Encoding.UTF8.GetBytes("c1\0"));
                Send(MessageType.PictureData, picture.Data);
                SpinWait.SpinUntil(() => relay.Sent.Count >= 1 && relay.Sent.Count >= BitConverter.ToUInt16(relay.Sent.First(), 2), 10000);
            }

            var fragments = relay.Sent.Take(BitConverter.ToUInt16(relay.Sent.First(), 2)).ToList();
            Assert.NotEmpty(fragments);
            var header = new PictureHeader { Data = fragments[0].Skip(14).Take(12).ToArray() };
            Assert.Equal((500, 312), (header.ScreenWidth, header.ScreenHeight));
            var jpeg = fragments[0].Skip(26).Concat(fragments.Skip(1).SelectMany(f => f.Skip(6))).ToArray();
            using (var image = new Bitmap(new MemoryStream(jpeg)))
            {
                Assert.Equal((500, 312), (image.Width, image.Height));
                var centre = image.GetPixel(250, 156);
                Assert.True(centre.R > 240 && centre.G < 16 && centre.B < 16, centre.ToString());
            }
        }

        /// <summary>Answers TXT queries over UDP on 127.0.0.1: a record for the one name it knows, "no such name" else.</summary>
        private static UdpClient TxtServer(string name, string text)
        {
            var server = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0));
            new Thread(() =>
            {
                try
                {
                    while (true)
                    {
                        var from = new IPEndPoint(IPAddress.Any, 0);
                        var query = server.Receive(ref from);
                        var labels = new List<string>();
                        var at = 12;
                        for (; query[at] != 0; at += query[at] + 1) labels.Add(Encoding.ASCII.GetString(query, at + 1, query[at]));
                        var question = query.Skip(12).Take(at + 5 - 12).ToArray();
                        var known = string.Join(".", labels) == name;
                        var rdata = new[] { (byte)text.Length }.Concat(Encoding.ASCII.GetBytes(text)).ToArray();
                        var reply = query.Take(2).Concat(new byte[] { 0x81, (byte)(known ? 0x80 : 0x83), 0, 1, 0, (byte)(known ? 1 : 0), 0, 0, 0, 0 })
                            .Concat(question)
                            .Concat(known ? new byte[] { 0xC0, 12, 0, 16, 0, 1, 0, 0, 0, 60, 0, (byte)rdata.Length }.Concat(rdata) : new byte[0]).ToArray();
                        server.Send(reply, reply.Length, from);
                    }
                }
                catch (Exception) { }
            }) { IsBackground = true }.Start();
            return server;
        }

        [Fact]
        public void ServerAddressIsFoundInTheDnsTxtRecordTheResolverServes()
        {
            using (var resolver = TxtServer("taltetra.school.test", "127.0.0.1"))
            {
                try
                {
                    Environment.SetEnvironmentVariable("DNSDISCOVERY_RESOLVER", "127.0.0.1:" + ((IPEndPoint)resolver.Client.LocalEndPoint).Port);
                    Environment.SetEnvironmentVariable("DNSDISCOVERY_RECORD", "taltetra.school.test");
                    Assert.Equal(IPAddress.Loopback, DnsTxtRecordLookup.FindServerByDnsTextRecordLookup());
                    Environment.SetEnvironmentVariable("DNSDISCOVERY_RECORD", "other.school.test");
                    Assert.Null(DnsTxtRecordLookup.FindServerByDnsTextRecordLookup());
                }
                finally
                {
                    Environment.SetEnvironmentVariable("DNSDISCOVERY_RESOLVER", null);
                    Environment.SetEnvironmentVariable("DNSDISCOVERY_RECORD", null);
                }
            }
        }

        [DllImport("libX11.so.6")] private static extern IntPtr XOpenDisplay(IntPtr name);
        [DllImport("libX11.so.6")] private static extern IntPtr XDefaultRootWindow(IntPtr display);
        [DllImport("libX11.so.6")] private static extern int XGrabKeyboard(IntPtr display, IntPtr window, bool ownerEvents, int pointerMode, int keyboardMode, IntPtr time);
        [DllImport("libX11.so.6")] private static extern int XUngrabKeyboard(IntPtr display, IntPtr time);
        [DllImport("libX11.so.6")] private static extern int XCloseDisplay(IntPtr display);
        [DllImport("libX11.so.6")] private static extern int XQueryTree(IntPtr display, IntPtr window, out IntPtr root, out IntPtr parent, out IntPtr children, out int count);
        [DllImport("libX11.so.6")] private static extern int XGetGeometry(IntPtr display, IntPtr window, out IntPtr root, out int x, out int y, out int width, out int height, out int border, out int depth);

        /// <summary>Whether another X client can take the keyboard now.</summary>
        private static bool KeyboardIsFree()
        {
            var display = XOpenDisplay(IntPtr.Zero);
            var free = XGrabKeyboard(display, XDefaultRootWindow(display), false, 1, 1, IntPtr.Zero) == 0;
            XUngrabKeyboard(display, IntPtr.Zero);
            XCloseDisplay(display);
            return free;
        }

        [Fact]
        public void BroadcastFillsTheScreenOutOfTheTaskbarWithTheKeyboardHeldUntilStopped()
        {
            var router = new PeerMessageRouter();
            var broadcast = new CloudBroadcastDispatcher(IPAddress.Loopback);
            broadcast.Start();
            router.Register(Routing.BroadcastImage, broadcast);
            var endpoint = new IPEndPoint(IPAddress.Loopback, int.Parse(broadcast.LocalRelayPort));
            var keyboardBlocker = new KeyboardBlocker();
            var service = new CloudBroadcastService(keyboardBlocker.HookKeyboard, keyboardBlocker.UnhookKeyboard);
            byte[] png;
            using (var image = new Bitmap(64, 48))
            using (var stream = new MemoryStream())
            {
                image.Save(stream, System.Drawing.Imaging.ImageFormat.Png);
                png = stream.ToArray();
            }

            var json = Encoding.UTF8.GetBytes("{\"type\":\"broadcastimage\",\"id\":\"b1\"}");
            var header = BitConverter.GetBytes(json.Length).Concat(json).ToArray();
            // the agent's UI thread is this one: it pumps while it waits
            bool Pump(Func<bool> until)
            {
                for (var i = 0; i < 500 && !until(); i++)
                {
                    Application.DoEvents();
                    Thread.Sleep(10);
                }
                return until();
            }

            var previous = SynchronizationContext.Current;
            SynchronizationContext.SetSynchronizationContext(new WindowsFormsSynchronizationContext());
            try
            {
                service.Start(endpoint, "b1");
                var view = Application.OpenForms.OfType<CloudBroadcastView>().Single();
                Assert.True(Pump(() =>
                {
                    router.RouteToClient(header.Concat(png).ToArray());
                    return view.Controls.OfType<PictureBox>().Any(p => p.Image != null);
                }), "the image is shown");
                Assert.True(view.TopMost, "the view is loaded");
                Assert.Equal(Screen.FromHandle(view.Handle).Bounds, view.Bounds);
                Assert.Equal(FormBorderStyle.None, view.FormBorderStyle);
                Assert.Equal(new Size(64, 48), ((PictureBox)view.Controls[0]).Image.Size);
                var exStyle = WindowsApi.User32.GetWindowLong(view.Handle, (int)WindowsApi.Structs.WindowStyle.GWL_EXSTYLE).ToInt64();
                Assert.Equal((long)WindowsApi.Structs.ExtendedWindowStyle.WS_EX_TOOLWINDOW, exStyle & ((long)WindowsApi.Structs.ExtendedWindowStyle.WS_EX_TOOLWINDOW | (long)WindowsApi.Structs.ExtendedWindowStyle.WS_EX_APPWINDOW));
                Assert.False(KeyboardIsFree());

                service.Stop();
                Assert.True(Pump(() => view.IsDisposed), "the view is closed");
                Assert.True(KeyboardIsFree(), "the keyboard is free");
            }
            finally
            {
                SynchronizationContext.SetSynchronizationContext(previous);
            }
        }

        /// <summary>The tools program's window: a form of this process titled "Tools".</summary>
        private class ToolsFormLauncher : IToolsProcessLauncher
        {
            public readonly Form Tools = new Form { Text = "Tools" };
            public readonly List<string> Calls = new List<string>();
            public Process StartTools(string exe) { Calls.Add("start " + exe); return Process.GetCurrentProcess(); }
            public void StopTools(Process process) => Calls.Add("stop");
            public IntPtr ReadMainWindowHandle(Process process) => Tools.Handle;
            public void WaitForMainWindowHandle(Process process, Action followOnAction) => followOnAction();
        }

        [Fact]
        public void ToolsWindowIsPlacedBorderlessInsideItsParentAndFollowsItsSize()
        {
            var launcher = new ToolsFormLauncher();
            using (var parent = new Form { Text = "Console", Size = new Size(700, 500) })
            using (var browser = new ExternalToolsBrowser(launcher, new WindowsApi.WindowsApi()))
            {
                parent.Show();
                launcher.Tools.Show();
                Application.DoEvents();
                var display = XOpenDisplay(IntPtr.Zero);
                try
                {
                    XQueryTree(display, launcher.Tools.Handle, out _, out var toolsFrame, out _, out _);
                    (IntPtr Parent, int Width, int Height) Placement()
                    {
                        XQueryTree(display, toolsFrame, out _, out var up, out _, out _);
                        XGetGeometry(display, toolsFrame, out _, out _, out _, out var width, out var height, out _, out _);
                        return (up, width, height);
                    }

                    browser.LoadToolsWindow(parent.Handle, 600, 400);
                    Assert.Equal((parent.Handle, 600, 400), Placement());
                    Assert.Equal(WindowsApi.WindowsApi.WS_VISIBLE, WindowsApi.User32.GetWindowLong(launcher.Tools.Handle, WindowsApi.WindowsApi.GWL_STYLE).ToInt32());
                    browser.ResizeToolsWindow(640, 420);
                    Assert.Equal((parent.Handle, 640, 420), Placement());
                    browser.UnloadToolsWindow();
                    Assert.Equal(new[] { "start TaltetraTools.exe", "stop" }, launcher.Calls);
                }
                finally
                {
                    XCloseDisplay(display);
                    launcher.Tools.Dispose();
                }
            }
        }

        [Fact]
        public void AeroPeekIsSwitchedInTheUsersDwmSettings()
        {
            const string dwm = @"HKEY_CURRENT_USER\Software\Microsoft\Windows\DWM";
            AeroPeek.EnableAeroPeek(false);
            Assert.Equal(0, Microsoft.Win32.Registry.GetValue(dwm, "EnableAeroPeek", null));
            AeroPeek.EnableAeroPeek();
            Assert.Equal(1, Microsoft.Win32.Registry.GetValue(dwm, "EnableAeroPeek", null));
        }
    }
}
