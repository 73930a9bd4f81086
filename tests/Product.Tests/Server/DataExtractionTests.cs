using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using DataBrokerClient.DataProvider;
using Newtonsoft.Json.Linq;
using Server.DataExtraction;
using Server.Models;
using Xunit;

namespace Product.Tests.Server
{
    public class DataExtractionTests : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();
        private readonly string _url;
        private readonly List<Tuple<string, string>> _received = new List<Tuple<string, string>>();

        // Stand-in for the maker's data extraction endpoint: answers the settings and sources, and keeps each
        // delivered (gzip) body by its path.
        public DataExtractionTests()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            _url = "http://127.0.0.1:" + port;
            _listener.Prefixes.Add(_url + "/");
            _listener.Start();
            Task.Run(() =>
            {
                try
                {
                    while (true) Answer(_listener.GetContext());
                }
                catch (Exception) { }
            });
        }

        private void Answer(HttpListenerContext context)
        {
            var path = context.Request.Url.AbsolutePath;
            string reply = "";
            if (path.StartsWith("/api/v1/data/deliver/sources/"))
                reply = "[\"captures\",\"screenshots\"]";
            else if (path.StartsWith("/api/v1/data/settings/"))
                reply = "{\"enabled\":true,\"schedule\":\"0 2 * * *\"}";
            else if (path.StartsWith("/api/v1/data/deliver/"))
            {
                using (var gzip = new GZipStream(context.Request.InputStream, CompressionMode.Decompress))
                using (var reader = new StreamReader(gzip))
                    lock (_received) _received.Add(Tuple.Create(path, reader.ReadToEnd()));
            }
            else
                context.Response.StatusCode = 404;
            var bytes = Encoding.UTF8.GetBytes(reply);
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            context.Response.Close();
        }

        public void Dispose() => _listener.Close();

        private class Blobs : IDataProvider
        {
            public ReportResults GetResults(string source) => throw new NotSupportedException();
            public Blob GetBlob(string source, string blobId) => new Blob { Data = Encoding.ASCII.GetBytes("img:" + blobId) };
        }

        private DataExtractionApiService Service() =>
            new DataExtractionApiService("LIC-1", new HttpClientWrapper(), new DataExtractionConfiguration { Endpoint = _url });

        [Fact]
        public void DataExtraction_ReadsSettingsAndSources_AndDeliversTheRowsWithTheirScreenshots()
        {
            var service = Service();

            Assert.Equal("0 2 * * *", service.GetSettings().Result.Schedule);
            Assert.Equal(new[] { "captures", "screenshots" }, service.GetDataSourcesToExport().Result);
            service.SendData("screenshots", new[] { new JObject { ["id"] = 1, ["location"] = "a.png" }, new JObject { ["id"] = 2, ["location"] = "b.png" } },
                CancellationToken.None, new Blobs()).Wait();

            var delivered = Assert.Single(_received);
            Assert.Equal("/api/v1/data/deliver/screenshots/LIC-1", delivered.Item1);
            var rows = JArray.Parse(delivered.Item2);
            Assert.Equal(new[] { 1, 2 }, rows.Select(r => (int)r["id"]));
            Assert.Equal(Convert.ToBase64String(Encoding.ASCII.GetBytes("img:b.png")), (string)rows[1]["data"]);
        }

        [Fact]
        public void DataExtraction_WithAnUnreachableEndpoint_ExportsNoSources()
        {
            var service = new DataExtractionApiService("LIC-1", new HttpClientWrapper(), new DataExtractionConfiguration { Endpoint = _url + "/missing" });

            Assert.Empty(service.GetDataSourcesToExport().Result);
            Assert.ThrowsAny<Exception>(() => service.GetSettings().Result);
        }
    }
}
