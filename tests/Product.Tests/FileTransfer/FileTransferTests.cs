using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using FileTransferDll;
using Xunit;

namespace Product.Tests.FileTransfer
{
    public class FileTransferTests : IDisposable
    {
        private readonly string _dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName;

        public void Dispose() { try { Directory.Delete(_dir, true); } catch { } }

        private static int FreePort()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        private string MakeFile(string name)
        {
            var data = new byte[200000];
            new Random(7).NextBytes(data);
            string path = Path.Combine(_dir, name);
            File.WriteAllBytes(path, data);
            return path;
        }

        private static FileTransferServer.Server StartServer(FileDirection direction, string folder, string file, ManualResetEventSlim done, Action<string> onComplete)
        {
            var server = new FileTransferServer.Server { Port = FreePort(), Direction = direction, RecvFolder = folder, FileName = file };
            server.TheFileCompleteDelegate = f => { onComplete(f); done.Set(); };
            server.Listen("TaltetraFileTransfer");
            for (int i = 0; i < 100 && !server.Listening; i++) Thread.Sleep(20);
            Assert.True(server.Listening);
            return server;
        }

        [Fact]
        public void FileSentByClient_ArrivesAtServer_ByteIdentical()
        {
            string source = MakeFile("source.bin");
            string recv = Directory.CreateDirectory(Path.Combine(_dir, "recv")).FullName + Path.DirectorySeparatorChar; // the folder is joined to the name as it stands
            string received = null;
            var done = new ManualResetEventSlim();
            var server = StartServer(FileDirection.RECV, recv, null, done, f => received = f);
            try
            {
                var client = new FileTransferClient.Client { RemoteIP = "127.0.0.1", RemotePort = server.Port, FileName = source, FileNameForServer = "copy.bin" };
                client.Connect();
                Assert.True(client.IsConnected);
                client.Send();
                Assert.True(done.Wait(10000));
                client.Cleanup();
                Assert.Equal(File.ReadAllBytes(source), File.ReadAllBytes(Path.Combine(recv, "copy.bin")));
            }
            finally { server.Stop(); }
        }

        [Fact]
        public void HeaderSplitAcrossReads_FileArrivesWithoutTheSizeField()
        {
            string recv = Directory.CreateDirectory(Path.Combine(_dir, "recv")).FullName + Path.DirectorySeparatorChar;
            var done = new ManualResetEventSlim();
            var server = StartServer(FileDirection.RECV, recv, null, done, f => { });
            try
            {
                using (var sender = new TcpClient())
                {
                    sender.Connect(IPAddress.Loopback, server.Port);
                    // the first read holds the name and only the start of the size field "13"
                    foreach (string part in new[] { "notes.txt\u001B1", "3\u001Bhello, world!" })
                    {
                        byte[] bytes = System.Text.Encoding.UTF8.GetBytes(part);
                        sender.GetStream().Write(bytes, 0, bytes.Length);
                        Thread.Sleep(300);
                    }
                }
                Assert.True(done.Wait(5000));
                Assert.Equal("hello, world!", File.ReadAllText(Path.Combine(recv, "notes.txt")));
            }
            finally { server.Stop(); }
        }

        [Fact]
        public void ServerInSendMode_ClientReceivesIntoFolder()
        {
            string source = MakeFile("pushed.bin");
            string recv = Directory.CreateDirectory(Path.Combine(_dir, "client")).FullName + Path.DirectorySeparatorChar;
            var serverDone = new ManualResetEventSlim();
            var clientDone = new ManualResetEventSlim();
            string received = null;
            var server = StartServer(FileDirection.SEND, null, source, serverDone, f => { });
            try
            {
                var client = new FileTransferClient.Client { RemoteIP = "127.0.0.1", RemotePort = server.Port, RecvFolder = recv };
                client.TheFileCompleteDelegate = f => { received = f; clientDone.Set(); };
                client.Connect();
                Assert.True(clientDone.Wait(10000));
                client.Cleanup();
                Assert.Equal(File.ReadAllBytes(source), File.ReadAllBytes(received));
            }
            finally { server.Stop(); }
        }
    }
}
