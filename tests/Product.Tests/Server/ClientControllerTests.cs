using System;
using System.Linq;
using ApplicationDataDLL;
using Newtonsoft.Json.Linq;
using Server;
using Server.ClientRequests;
using Server.Controllers;
using Server.Services;
using Xunit;

namespace Product.Tests.Server
{
    public class ClientControllerTests : IDisposable
    {
        private readonly ServerFixture _fixture = new ServerFixture();
        private readonly TestMessageHandler _handler = new TestMessageHandler();

        public void Dispose() => _fixture.Dispose();

        // The client answers each request of the server's client channel as its request pump does.
        private void AnswerRequests(Func<string, JObject> answer)
        {
            _fixture.Amy.OnSend = (name, message) =>
            {
                var request = name.Split('\u0001')[1];
                var reply = answer(request);
                if (reply == null) return;
                reply["msgId"] = JObject.Parse(message)["msgId"];
                _handler.Handlers["ClientResponse"](new MessageParams(id => null) { ThisCommandArgs = new[] { "ClientResponse", request }, TheData = reply.ToString() });
            };
        }

        private PeerConnectionController PeerConnection() =>
            new PeerConnectionController(_fixture.Clients, new ClientChannel(_handler), _fixture.Access);

        [Fact]
        public void PeerConnectionOffer_EnablesWebRtcOnTheClient_AndReturnsItsOffer()
        {
            _fixture.Amy.Status = StatusType.Connected;
            var controller = PeerConnection();
            AnswerRequests(request => request == "GetPeerConnectionOffer" ? new JObject { ["sdp"] = "offer-sdp" } : new JObject());

            var reply = _fixture.Call(controller, "Get:peerconnection/offer", "teacher", new { clientId = 1, connectionId = "c1", iceServers = new[] { "stun:127.0.0.1" } });

            Assert.True((bool)reply["success"], reply.ToString());
            Assert.Equal("offer-sdp", (string)reply["data"]["sdp"]);
            Assert.Equal(new[] { "ClientRequest\u0001EnableWebRtc", "ClientRequest\u0001GetPeerConnectionOffer" }, _fixture.Amy.Sent.Select(s => s.Split('|')[0]));
            Assert.Contains("stun:127.0.0.1", _fixture.Amy.Sent[1]);
        }

        [Fact]
        public void PeerConnectionOffer_ToADisconnectedClientOrByAStranger_IsNotSent()
        {
            var controller = PeerConnection();
            _fixture.Amy.Status = StatusType.Unknown;
            Assert.False((bool)_fixture.Call(controller, "Get:peerconnection/offer", "teacher", new { clientId = 1, connectionId = "c1", iceServers = new string[0] })["success"]);
            _fixture.Amy.Status = StatusType.Connected;
            Assert.False((bool)_fixture.Call(controller, "Get:peerconnection/offer", "pupil", new { clientId = 1, connectionId = "c1", iceServers = new string[0] })["success"]);
            Assert.Empty(_fixture.Amy.Sent);
        }

        [Fact]
        public void LogOn_SendsTheLogonToEachClientAsAnEcho()
        {
            var controller = new LogOnController(new LogOnService(_handler), _fixture.Access);

            var reply = _fixture.Call(controller, "Post:manage/logon", "teacher",
                new { clients = new[] { new { id = 1 } }, logonParameters = new { username = "amy", password = "pw", domain = "SCHOOL" } });

            Assert.True((bool)reply["success"], reply.ToString());
            var message = Assert.Single(_handler.Console);
            Assert.Equal(new[] { "ECHO", "", "1", "LOGON", "manage/logon" }, message.ThisCommandArgs);
            Assert.Contains("amy", message.TheData);
            Assert.Contains("WINDOWS", message.TheData);
            Assert.EndsWith("false", message.TheData);
            Assert.Equal("ECHO\u0001\u00011\u0001LOGON\u0001manage/logon\u0002" + message.TheData, message.DataForServer);
        }

        [Fact]
        public void LogOn_ToAClientTheUserCannotSee_IsRefused()
        {
            var reply = _fixture.Call(new LogOnController(new LogOnService(_handler), _fixture.Access), "Post:manage/logon", "pupil",
                new { clients = new[] { new { id = 1 } }, logonParameters = new { username = "amy", password = "pw" } });

            Assert.False((bool)reply["success"]);
            Assert.Empty(_handler.Console);
        }

        [Fact]
        public void ThumbnailStart_AsksTheClientToSendItsDesktop_UnlessItsUserIsSensitive()
        {
            _fixture.Rights.GetAccessRightForEntity("teacher").BypassRemoteControlSecurity = true;
            var controller = new ThumbnailController(_fixture.Clients, new ClientChannel(_handler), null, _fixture.Access, _fixture.Data);
            AnswerRequests(request => new JObject());

            var reply = _fixture.Call(controller, "Post:thumbnail/start", "teacher", new { clientId = 1, connectionId = "c7" });

            Assert.True((bool)reply["success"], reply.ToString());
            var sent = Assert.Single(_fixture.Amy.Sent).Split('|');
            Assert.Equal("ClientRequest\u0001StartDesktopSend", sent[0]);
            Assert.Equal("c7", (string)JObject.Parse(sent[1])["ConnectionId"]);

            _fixture.Data.TaltetraSettings.SensitiveUsers = new System.Collections.Generic.List<string> { "amy" };
            Assert.False((bool)_fixture.Call(controller, "Post:thumbnail/stop", "teacher", new { clientId = 1, connectionId = "c7" })["success"]);
            Assert.Single(_fixture.Amy.Sent);
        }

        [Fact]
        public void ThumbnailSetSize_ReachesTheClientForATeacher_NotForAUserWithoutConsoleRights()
        {
            _fixture.Rights.GetAccessRightForEntity("teacher").BypassRemoteControlSecurity = true;
            AnswerRequests(request => new JObject());
            var channel = new ClientChannel(_handler);
            var size = new { thumbnailSizeMessage = new[] { new { clientId = 1, connectionId = "c7", width = 320, height = 200 } } };

            foreach (var (controller, route) in new (object, string)[] {
                (new ThumbnailController(_fixture.Clients, channel, null, _fixture.Access, _fixture.Data), "Post:thumbnail/setsize"),
                (new LegacyClientController(_fixture.Clients, channel, null, _fixture.Access), "Post:client/SetThumbnailSize") })
            {
                _fixture.Amy.Sent.Clear();
                Assert.False((bool)_fixture.Call(controller, route, "stranger", size)["success"]);
                Assert.Empty(_fixture.Amy.Sent);
                Assert.True((bool)_fixture.Call(controller, route, "teacher", size)["success"]);
                Assert.Equal("ClientRequest\u0001SetThumbnailSize", Assert.Single(_fixture.Amy.Sent).Split('|')[0]);
            }
        }
    }
}
