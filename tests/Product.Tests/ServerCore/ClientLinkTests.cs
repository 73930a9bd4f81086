using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using CyviVik;
using EduPro.Client;
using Newtonsoft.Json.Linq;
using Server.ClientRequests;
using TaltetraClientSVC;
using Xunit;

namespace Product.Tests.ServerCore
{
    // The server core's TCP port for the clients, with the agent's ServerLink as TaltetraClientSVC joins it.
    [Collection("ServerCore")]
    public class ClientLinkTests : IDisposable
    {
        private readonly ServerCoreFiles _files = new ServerCoreFiles("Groups.xml");
        private readonly TaltetraServer _server = TaltetraServerInstance.TaltetraServer;

        public ClientLinkTests()
        {
            File.WriteAllText(ServerCoreFiles.ConfigFile, new JObject { ["client_listener"] = new JObject { ["Address"] = "127.0.0.1", ["Port"] = 0, ["PreSharedKey"] = "shared" } }.ToString());
            _server.StartNow("AlroRia", null);
        }

        public void Dispose()
        {
            _server.StopNow();
            _files.Dispose();
        }

        private static void WaitFor(Func<bool> condition)
        {
            var until = DateTime.UtcNow.AddSeconds(20);
            while (!condition())
            {
                Assert.True(DateTime.UtcNow < until, "timed out");
                Thread.Sleep(50);
            }
        }

        [Fact]
        public void TheAgentHandshakesAnnouncesAndExchangesMessagesWithTheServer()
        {
            var received = new ConcurrentQueue<string>();
            var pump = new ClientRequestAdapter();
            pump.AddRequestHandler("Echo", (data, responder) => responder.SendResponse(JObject.Parse(data).Value<string>("text")));
            var link = new ServerLink("127.0.0.1", _server.ClientListener.Port, "shared");
            pump.WireUpSendMessage(message => link.Send(message) ? "" : null);
            link.MessageReceived += message => { if (!TaltetraClientSVC.Program.Dispatch(pump, message)) received.Enqueue(message); };
            link.Start();
            try
            {
                WaitFor(() => _server.Clients.ClientList.Any());
                var client = _server.Clients.ClientList.Single();
                Assert.Equal(Environment.MachineName, client.ComputerName);
                WaitFor(() => received.Contains("-1|ANNOUNCE\u0001\u0001\u0002" + client.ID));

                link.Send("GET_GROUPS_HASH\u0001-1\u0002");
                WaitFor(() => received.Contains("-1|GET_GROUPS_HASH\u0002" + _server.ApplicationData.Groups.GroupsMD5Hash));

                var response = new ClientChannel(_server.MessageHandler).Send(client, "Echo", new JObject { ["text"] = "h\u00e9" }, TimeSpan.FromSeconds(10));
                Assert.True(response.IsComplete);
                Assert.Equal("h\u00e9", (string)response.Data["response"]);
            }
            finally
            {
                link.Stop();
            }
            WaitFor(() => !_server.Clients.ClientList.Any());
        }

        [Fact]
        public void AWrongAnswerToTheChallengeIsRefused()
        {
            using (var client = new TcpClient("127.0.0.1", _server.ClientListener.Port))
            {
                var stream = client.GetStream();
                stream.ReadTimeout = 10000;
                Write(stream, "AUTHENTICATE_L2\u0002" + new string('a', 64));
                Assert.StartsWith("-1|CHALLENGE_L2\u0002", Read(stream));
                Write(stream, "RESPONSE_L2\u0002" + new string('0', 128));
                Assert.Null(Read(stream));
            }
            Assert.Empty(_server.Clients.ClientList);
        }

        private static void Write(NetworkStream stream, string message)
        {
            var text = Encoding.UTF8.GetBytes(message);
            stream.Write(BitConverter.GetBytes(text.Length).Concat(text).ToArray(), 0, text.Length + 4);
        }

        private static string Read(NetworkStream stream)
        {
            var size = new byte[4];
            if (stream.Read(size, 0, 4) == 0)
                return null;
            var text = new byte[BitConverter.ToInt32(size, 0)];
            for (var read = 0; read < text.Length;)
                read += stream.Read(text, read, text.Length - read);
            return Encoding.UTF8.GetString(text);
        }
    }
}
