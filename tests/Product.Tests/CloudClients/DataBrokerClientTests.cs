using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Threading;
using DataBroker;
using DataBrokerClient.Client;
using DataBrokerClient.DataProvider;
using Newtonsoft.Json.Linq;
using StandInCertificates;
using Xunit;

namespace Product.Tests.CloudClients
{
    public class DataBrokerClientTests : IDisposable
    {
        /// <summary>The school server's data as the client reads it: its settings point at the broker stand-in.</summary>
        private class SchoolData : IDataProvider
        {
            public readonly Dictionary<string, string> Configuration = new Dictionary<string, string>();
            public readonly ManualResetEventSlim SlowSourceEntered = new ManualResetEventSlim(), SlowSourceRelease = new ManualResetEventSlim();

            public ReportResults GetResults(string source)
            {
                switch (source)
                {
                    case "configuration":
                        return new ReportResults("configuration", new[] { "key", "value" }, Configuration.Select(c => new ResultRow(new object[] { c.Key, c.Value })));
                    case "slow":
                        SlowSourceEntered.Set();
                        SlowSourceRelease.Wait(TimeSpan.FromSeconds(20));
                        return new ReportResults("slow", new[] { "n" }, new[] { new ResultRow(new object[] { 1 }) });
                    default:
                        return new ReportResults(source, new[] { "name", "year" },
                            Enumerable.Range(1, 40).Select(i => new ResultRow(new object[] { i == 2 ? "Cy \"Jr\", Lee" : "pupil" + i, 7 + i % 5 })));
                }
            }

            public Blob GetBlob(string source, string blobId)
            {
                using (var image = new Bitmap(400, 300))
                using (var png = new MemoryStream())
                {
                    image.Save(png, ImageFormat.Png);
                    return new Blob { Data = png.ToArray(), Type = "image/png" };
                }
            }
        }

        private readonly DataBrokerServer _broker = new DataBrokerServer();
        private readonly SchoolData _data = new SchoolData();
        private readonly DataBrokerClient.Client.DataBrokerClient _client;

        public DataBrokerClientTests()
        {
            MonoTrustStore.Trust(_broker.Certificate);
            foreach (var setting in new Dictionary<string, string> { ["address"] = _broker.Address, ["hub_port"] = _broker.Port.ToString(), ["api_port"] = "1",
                         ["school_id"] = "S-7", ["server_id"] = "srv-1", ["organisation_id"] = "org-3" })
                _data.Configuration.Add(setting.Key, setting.Value);
            _client = new DataBrokerClient.Client.DataBrokerClient(_data);
        }

        public void Dispose()
        {
            _client.Stop();
            MonoTrustStore.Untrust(_broker.Certificate);
            _broker.Dispose();
        }

        internal static void WaitFor(Func<bool> condition, int seconds = 20)
        {
            var until = DateTime.UtcNow.AddSeconds(seconds);
            while (!condition())
            {
                Assert.True(DateTime.UtcNow < until, "timed out");
                Thread.Sleep(20);
            }
        }

        // Our sockets to the broker that it has closed and we keep open (CLOSE_WAIT).
        private int SocketsLeftOpen() => File.ReadAllLines("/proc/net/tcp").Skip(1)
            .Select(line => line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))
            .Count(c => c[2].EndsWith(":" + _broker.Port.ToString("X4")) && c[3] == "08");

        private void Connect()
        {
            _client.Start(SelfSignedCertificate.Create("school-server")).Wait(TimeSpan.FromSeconds(20));
            WaitFor(() => _broker.Groups.Values.Contains("srv-1"));
        }

        [Fact]
        public void StartsOnlyWithClientCertificateAndJoinsBrokerHub()
        {
            _client.Start().Wait();
            Assert.Equal(StatusCode.NotStarted, _client.Status.StatusCode);
            Assert.Equal(0, _broker.Joins);

            Connect();
            Assert.Equal(StatusCode.Connected, _client.Status.StatusCode);
        }

        [Fact]
        public void PostDataSendsPagesOfJsonOrCsv()
        {
            Connect();
            _broker.Call("srv-1", "PostData", "students", new Dictionary<string, string> { ["requestid"] = "r1", ["post_page_size"] = "300" });
            _broker.Call("srv-1", "PostData", "students", new Dictionary<string, string> { ["requestid"] = "r2", ["data_type"] = "csv" });
            _broker.Call("srv-1", "PostData", "students", new Dictionary<string, string> { ["requestid"] = "r3", ["data_limit"] = "300" });
            WaitFor(() => new[] { "r1", "r2", "r3" }.All(r => _broker.Posts.TryGetValue(r, out var p) && p.Finished));
            WaitFor(() => SocketsLeftOpen() == 0, 5);

            var json = JArray.Parse(_broker.Posts["r1"].Text);
            Assert.Equal(40, json.Count);
            Assert.Equal(new JObject { ["school_id"] = "S-7", ["name"] = "pupil1", ["year"] = 8 }, json[0]);
            Assert.True(_broker.Posts["r1"].Pages.Count > 5);
            Assert.Equal("students", _broker.Posts["r1"].Source);

            var csv = _broker.Posts["r2"].Text.Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
            Assert.Equal(41, csv.Length);
            Assert.Equal("school_id,name,year", csv[0]);
            Assert.Equal("S-7,\"Cy 'Jr', Lee\",9", csv[2]);

            var truncated = _broker.Posts["r3"].Text;
            Assert.True(truncated.Length <= 300 && JArray.Parse(truncated).Count < 40);
        }

        [Fact]
        public void SendsBlobAndResizedBlob()
        {
            Connect();
            _broker.Call("srv-1", "SendBlob", "shot-0", "SomethingElse");
            _broker.Call("srv-1", "SendBlob", "shot-1", "SendDataToInsight");
            _broker.Call("srv-1", "SendResizedBlob", "shot-2", "SendDataToInsight");
            WaitFor(() => _broker.Blobs.ContainsKey("shot-1") && _broker.Blobs.ContainsKey("shot-2"));

            Assert.False(_broker.Blobs.ContainsKey("shot-0"));
            using (var original = Image.FromStream(new MemoryStream((byte[])_broker.Blobs["shot-1"]["Data"])))
                Assert.Equal(new Size(400, 300), original.Size);
            Assert.True((bool)_broker.Blobs["shot-2"]["IsResized"]);
            using (var resized = Image.FromStream(new MemoryStream((byte[])_broker.Blobs["shot-2"]["Data"])))
            {
                Assert.Equal(new Size(180, 180), resized.Size);
                Assert.Equal(ImageFormat.Jpeg.Guid, resized.RawFormat.Guid);
            }
        }

        [Fact]
        public void StopRightNowCancelsRequestAndQueryVersionAnswers()
        {
            Connect();
            _broker.Call("srv-1", "PostData", "slow", new Dictionary<string, string> { ["requestid"] = "r9" });
            Assert.True(_data.SlowSourceEntered.Wait(TimeSpan.FromSeconds(20)));
            _broker.Call("srv-1", "StopRightNow", new Dictionary<string, string> { ["requestid"] = "r9" });
            _broker.Call("srv-1", "QueryVersion");
            WaitFor(() => _broker.Versions.ContainsKey("srv-1"));
            _data.SlowSourceRelease.Set();

            _broker.Call("srv-1", "PostData", "students", new Dictionary<string, string> { ["requestid"] = "r10" });
            WaitFor(() => _broker.Posts.TryGetValue("r10", out var p) && p.Finished);
            Assert.False(_broker.Posts.ContainsKey("r9"));
            Assert.Equal("S-7", (string)_broker.Versions["srv-1"]["SchoolID"]);
            Assert.Equal("org-3", (string)_broker.Versions["srv-1"]["OrgID"]);
        }

        [Fact]
        public void HeartRateMonitorRestartsConnectionAfterMissedHeartbeats()
        {
            Connect();
            _broker.Call("srv-1", "ConfigureHeartRate", TimeSpan.FromMilliseconds(250));
            WaitFor(() => _broker.Heartbeats >= 6);
            Assert.Equal(1, _broker.Joins);

            _broker.AnswerHeartbeats = false;
            WaitFor(() => _broker.Joins >= 2);
            _broker.AnswerHeartbeats = true;
            Assert.True(_broker.Heartbeats >= 9);
        }
    }
}
