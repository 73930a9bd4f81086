using System;
using System.IO;
using Definitions;
using Utilities;
using Xunit;

namespace Product.Tests.Foundation
{
    public class UtilitiesTests
    {
        [Fact]
        public void Base64_EncodesAndDecodesUtf8()
        {
            Assert.Equal("aGVsbG8=", Base64.Encode("hello"));
            Assert.Equal("Grüße €", Base64.Decode(Base64.Encode("Grüße €")));
        }

        [Fact]
        public void Hash_GenerateMD5ForStringAndFile()
        {
            Assert.Equal("900150983cd24fb0d6963f7d28e17f72", Hash.GenerateMD5("abc"));

            var path = Path.GetTempFileName();
            try
            {
                File.WriteAllText(path, "abc");
                Assert.Equal("900150983cd24fb0d6963f7d28e17f72", Hash.GenerateMD5ForFile(path));
                Assert.Equal("900150983cd24fb0d6963f7d28e17f72", Hash.GeneratteMD5FromFileStream(path));
            }
            finally
            {
                File.Delete(path);
            }
        }

        [Fact]
        public void HexConverters_RoundTripAndRefuseOddLength()
        {
            Assert.Equal(new byte[] { 0x0a, 0xff, 0x10 }, HexStringConverter.ToByteArray("0AfF10"));
            Assert.Equal("0aff10", ByteArrayConverter.ToHexString(new byte[] { 0x0a, 0xff, 0x10 }));
            Assert.Throws<ArgumentException>(() => HexStringConverter.ToByteArray("abc"));
        }

        [Fact]
        public void PathTraversalChecker_AcceptsChildPathsAndRefusesParentSegments()
        {
            Assert.False(PathTraversalChecker.CheckForPathTraversal("reports/2026/summary..txt"));
            Assert.False(PathTraversalChecker.CheckForPathTraversal(@"images\day.png"));
            Assert.True(PathTraversalChecker.CheckForPathTraversal("reports/../secret"));
            Assert.True(PathTraversalChecker.CheckForPathTraversal(@"reports\..\secret"));
            Assert.True(PathTraversalChecker.CheckForPathTraversal("reports/.."));
            Assert.True(PathTraversalChecker.CheckForPathTraversal(".."));
        }

        [Fact]
        public void ExpiredFileDeletor_DeletesOnlyWhatIsOlderThanTheRetention()
        {
            var server = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
            var today = DateTime.Now;
            var old = today.AddDays(-40);
            try
            {
                var images = Path.Combine(server, "Data", "Logs", "Images");
                var computerLogs = Path.Combine(server, "Data", "Logs", "ComputerLoggingV2");
                var reports = Path.Combine(server, "ScheduledReports");
                var recordings = Path.Combine(server, "Recordings", "PUBLIC");
                foreach (var folder in new[] { images, computerLogs, reports })
                {
                    Directory.CreateDirectory(Path.Combine(folder, old.ToString("yyyy-MM-dd")));
                    Directory.CreateDirectory(Path.Combine(folder, today.ToString("yyyy-MM-dd")));
                }
                Directory.CreateDirectory(recordings);
                var oldVideo = Path.Combine(recordings, "pc1+user+" + old.ToString("yyyyMMdd") + ".mp4");
                var newVideo = Path.Combine(recordings, "pc1+user+" + today.ToString("yyyyMMdd") + ".mp4");
                File.WriteAllText(oldVideo, "");
                File.WriteAllText(newVideo, "");

                new ExpiredFileDeletor(server) { RetentionPeriod = TimeSpan.Zero }.PerformDeletion();
                Assert.True(File.Exists(oldVideo));
                Assert.True(Directory.Exists(Path.Combine(images, old.ToString("yyyy-MM-dd"))));

                new ExpiredFileDeletor(server) { RetentionPeriod = TimeSpan.FromDays(30) }.PerformDeletion();
                foreach (var folder in new[] { images, computerLogs, reports })
                {
                    Assert.False(Directory.Exists(Path.Combine(folder, old.ToString("yyyy-MM-dd"))));
                    Assert.True(Directory.Exists(Path.Combine(folder, today.ToString("yyyy-MM-dd"))));
                }
                Assert.False(File.Exists(oldVideo));
                Assert.True(File.Exists(newVideo));
            }
            finally
            {
                if (Directory.Exists(server)) Directory.Delete(server, true);
            }
        }

        [Fact]
        public void EnumConverter_ParsesIgnoringCaseAndFallsBack()
        {
            Assert.Equal(GroupOrigin.Google, EnumConverter.ConvertStringToGroupOrigin("google"));
            Assert.Equal(GroupOrigin.VNCListServer, EnumConverter.ConvertStringToGroupOrigin("unknown origin"));
            Assert.Equal(GroupOrigin.VNCListServer, EnumConverter.ConvertStringToGroupOrigin(null));
            Assert.Equal(GroupType.ClassRoom, EnumConverter.ConvertStringToGroupType("CLASSROOM"));
            Assert.Equal(GroupType.Default, EnumConverter.ConvertStringToGroupType("no such type"));
        }

        [Fact]
        public void ServerUrl_LicenceServerUrlComesFromAppSettings()
        {
            var url = AppSettingsDomain.Run("<add key=\"LicencingServiceWebAPIURL\" value=\"http://127.0.0.1:9/licence/\" />", ReadLicenceServerUrl);
            Assert.Equal("http://127.0.0.1:9/licence/", url);
        }

        private static void ReadLicenceServerUrl()
        {
            AppDomain.CurrentDomain.SetData("result", ServerUrl.LicenceServerUrl());
        }
    }
}
