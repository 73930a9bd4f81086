using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using DownloadService;
using DownloadService.RequestModel.Client.Helper;
using DownloadService.RequestModel.Client.Security.OpenAuthentication.Request;
using DownloadService.RequestModel.Client.Service;
using DownloadService.RequestModel.Configuration;
using DownloadService.RequestModel.Models;
using LicensingService;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Product.Tests.CloudClients
{
    public class DownloadServiceClientTests : IDisposable
    {
        private readonly string _root = Path.Combine(Path.GetTempPath(), "dl-" + Guid.NewGuid().ToString("N"));
        private readonly LicensingServer _licensing = new LicensingServer().Start();
        private readonly DownloadServer _downloads;
        private readonly OAuthConfig _client = new OAuthConfig("school-42", "s3cret");

        public DownloadServiceClientTests()
        {
            Directory.CreateDirectory(Path.Combine(_root, "server", "7"));
            Directory.CreateDirectory(Path.Combine(_root, "server", "8"));
            Directory.CreateDirectory(Path.Combine(_root, "local"));
            File.WriteAllText(Path.Combine(_root, "server", "7", "old.msi"), "seven");
            File.WriteAllText(Path.Combine(_root, "server", "8", "Setup.msi"), "eight, the new build");
            File.WriteAllText(Path.Combine(_root, "server", "8", "readme.txt"), "notes");
            _downloads = new DownloadServer(Path.Combine(_root, "server")).Start();
            _downloads.Clients["school-42"] = "s3cret";
            _licensing.Clients["school-42"] = "s3cret";
        }

        public void Dispose()
        {
            _licensing.Dispose();
            _downloads.Dispose();
            Directory.Delete(_root, true);
        }

        private DownloadClient Client() =>
            new DownloadClient(_client, _downloads.Url, new Dictionary<string, string> { ["machine"] = "srv1" }, "LIC-1");

        /// <summary>The licensing calls run as in a program whose .config sets LicencingServiceWebAPIURL to the stand-in.</summary>
        public class ProgramDomain : MarshalByRefObject
        {
            public string[] WebCheck(string clientId, string secret, string downloadServiceUrl)
            {
                var client = new DownloadClient(new OAuthConfig(clientId, secret), downloadServiceUrl, new Dictionary<string, string> { ["machine"] = "srv1" }, "LIC-1");
                return new[] { client.ApplyWebCheckAndGetResponse(null), client.ApplyWebCheckAndGetSSLCertificate() };
            }
        }

        private string[] WebCheckInProgram(string secret)
        {
            var configFile = Path.Combine(_root, "program.config");
            File.WriteAllText(configFile, $"<configuration><appSettings><add key=\"LicencingServiceWebAPIURL\" value=\"{_licensing.Url}\" /></appSettings></configuration>");
            var domain = AppDomain.CreateDomain("program", null, new AppDomainSetup { ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, ConfigurationFile = configFile });
            try
            {
                var program = (ProgramDomain)domain.CreateInstanceAndUnwrap(typeof(ProgramDomain).Assembly.FullName, typeof(ProgramDomain).FullName);
                return program.WebCheck("school-42", secret, _downloads.Url);
            }
            finally { AppDomain.Unload(domain); }
        }

        [Fact]
        public void LicenceCheckinIsRefused()
        {
            var viaLicensing = WebCheckInProgram("s3cret");
            Assert.Equal("Refused", (string)JObject.Parse(viaLicensing[0])["status"]);
            Assert.Contains("LIC-1", (string)JObject.Parse(viaLicensing[0])["failure"]["message"]);
            Assert.Equal("", viaLicensing[1]);
            Assert.Equal("Refused", (string)JObject.Parse(Client().ApplyWebCheckAndGetResponseViaDownloadService())["status"]);
        }

        [Fact]
        public void ClientCredentialsTokenIsIssuedOnlyToKnownClient()
        {
            var token = new OAuth2Client(new Uri(_licensing.Url + "/oauth/token"), _client, null).RequestClientCredentials();
            Assert.False(token.IsTokenError);
            Assert.Equal("bearer", token.TokenType);
            Assert.Equal(3600, token.ExpiresIn);
            Assert.False(string.IsNullOrEmpty(token.AccessToken));

            var refused = new OAuth2Client(new Uri(_licensing.Url + "/oauth/token"), _client, "not-the-secret").RequestClientCredentials();
            Assert.True(refused.IsTokenError);
            Assert.Equal("", WebCheckInProgram("wrong")[0]);
        }

        [Fact]
        public void FilesOfVersionAreListedAndDownloadedWithMd5Check()
        {
            var client = Client();
            var list = client.ListFilesFromDownloadService(8);
            var files = client.GetFilesForVersion(list.Versions, 8);
            Assert.Equal(new[] { "Setup.msi", "readme.txt" }, files.Select(f => f.FileName));

            var setup = files.First(f => f.FileName == "Setup.msi");
            var md5 = FileMD5Checker.GenerateHash(Path.Combine(_root, "server", "8", "Setup.msi"));
            Assert.True(client.DownloadFile(setup, Path.Combine(_root, "local"), md5), client.Error);
            Assert.Equal("eight, the new build", File.ReadAllText(Path.Combine(_root, "local", "Setup.msi")));
            Assert.Equal(1, _downloads.DownloadRequests);
        }

        [Fact]
        public void CorruptDownloadIsRefusedAfterRetries()
        {
            var client = Client();
            var setup = client.GetFilesForVersion(client.ListFilesFromDownloadService(8).Versions, 8).First(f => f.FileName == "Setup.msi");
            var md5OfOtherContent = FileMD5Checker.GenerateHash(Path.Combine(_root, "server", "7", "old.msi"));

            Assert.False(client.DownloadFile(setup, Path.Combine(_root, "local"), md5OfOtherContent));
            Assert.Contains("MD5 check failed", client.Error);
            Assert.Equal(3, _downloads.DownloadRequests);
            Assert.False(File.Exists(Path.Combine(_root, "local", "Setup.msi")));
        }

        [Fact]
        public void AutoUpdateFileListIsSavedAndReadBack()
        {
            var update = new AutoUpdate(7, Path.Combine(_root, "updates"));
            Assert.True(update.ShouldUpdateServerToVersion(8));
            Assert.False(update.SaveFilesListLocally(new FileListForVersionResponseModel { Versions = new VersionModel[0] }));

            Assert.True(update.SaveFilesListLocally(Client().ListFilesFromDownloadService(7)));
            var read = update.ReadFilesListFromTheSystem().ToList();
            Assert.Equal(new[] { 7, 8 }, read.Select(v => v.Files.First().VersionNumber));
            Assert.Equal(3, read.SelectMany(v => v.Files).Select(f => f.FileId).Distinct().Count());

            update.ClearAutoUpdateFiles();
            Assert.Null(update.ReadFilesListFromTheSystem());
        }
    }
}
