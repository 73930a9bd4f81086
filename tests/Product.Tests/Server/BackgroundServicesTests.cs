using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using System.Threading.Tasks;
using ApplicationDataDLL;
using CyviVik;
using DataBroker;
using log4net;
using log4net.Appender;
using log4net.Core;
using Newtonsoft.Json.Linq;
using Product.Tests.CloudClients;
using Server.Email;
using Server.Reporting;
using StandInCertificates;
using Xunit;

namespace Product.Tests.Server
{
    // The background services as the server core (060 TaltetraServer.StartNow) creates them.
    public class BackgroundServicesTests : IDisposable
    {
        private readonly string _folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "bgservices-" + Guid.NewGuid().ToString("N"))).FullName;

        public void Dispose() => Directory.Delete(_folder, true);

        private static void WaitFor(Func<bool> condition)
        {
            var until = DateTime.UtcNow.AddSeconds(20);
            while (!condition())
            {
                Assert.True(DateTime.UtcNow < until, "timed out");
                Thread.Sleep(50);
            }
        }

        private InsightReporting Reporting(string activationCode, JObject insight, global::Server.Data.DataSources dataSources = null)
        {
            File.WriteAllText(Path.Combine(_folder, clsLicence2.LicenceFileName), $"<Licence><EstablishmentName>School</EstablishmentName><ActivationCode>{activationCode}</ActivationCode></Licence>");
            File.WriteAllText(Path.Combine(_folder, "config.json"), new JObject { ["insight"] = insight }.ToString());
            var licence = new clsLicence2(Path.Combine(_folder, clsLicence2.LicenceFileName));
            return new InsightReporting(_folder, Path.Combine(_folder, "config.json"), () => licence, dataSources);
        }

        private void NameCertificate(string password)
        {
            File.WriteAllBytes(Path.Combine(_folder, "broker-client.pfx"), SelfSignedCertificate.Create("school-server").Export(X509ContentType.Pfx, "s3cret"));
            File.WriteAllText(Path.Combine(_folder, InsightReporting.CertificateInfoFileName), "certificate_filename, password\nbroker-client.pfx, " + password + "\n");
        }

        [Fact]
        public void Reporting_OnceItsCertificateIsNamed_ServesTheServersSourcesToTheDataBroker()
        {
            using (var broker = new DataBrokerServer())
            {
                MonoTrustStore.Trust(broker.Certificate);
                try
                {
                    NameCertificate("s3cret");
                    using (var reporting = Reporting("SRV-9", new JObject { ["address"] = "127.0.0.1", ["hub_port"] = broker.Port.ToString(), ["school_id"] = "S-4" }))
                    {
                        reporting.Start();
                        WaitFor(() => broker.Groups.Values.Contains("SRV-9"));
                        broker.Call("SRV-9", "PostData", "capture_severities", new Dictionary<string, string> { ["requestid"] = "r1" });
                        broker.Call("SRV-9", "PostData", "school", new Dictionary<string, string> { ["requestid"] = "r2" });
                        WaitFor(() => new[] { "r1", "r2" }.All(r => broker.Posts.TryGetValue(r, out var p) && p.Finished));
                    }

                    var severities = JArray.Parse(broker.Posts["r1"].Text);
                    Assert.Equal(Enum.GetValues(typeof(Definitions.CaptureSeverity)).Length, severities.Count);
                    Assert.Equal("S-4", (string)severities[0]["school_id"]);
                    Assert.Equal((int)Enum.GetValues(typeof(Definitions.CaptureSeverity)).GetValue(0), (int)severities[0]["id"]);
                    var school = (JObject)JArray.Parse(broker.Posts["r2"].Text).Single();
                    Assert.Equal("SRV-9", (string)school["server_id"]);
                    Assert.Equal("School", (string)school["school_name"]);
                }
                finally
                {
                    MonoTrustStore.Untrust(broker.Certificate);
                }
            }
        }

        [Fact]
        public void Reporting_WithAWrongCertificatePasswordOrWithoutALicence_DoesNotJoinTheDataBroker()
        {
            var started = new List<InsightReporting>();
            using (var broker = new DataBrokerServer())
            {
                MonoTrustStore.Trust(broker.Certificate);
                try
                {
                    var insight = new JObject { ["address"] = "127.0.0.1", ["hub_port"] = broker.Port.ToString() };
                    foreach (var (password, activationCode) in new[] { ("wrong", "SRV-1"), ("s3cret", ""), ("s3cret", "SRV-3") })
                    {
                        NameCertificate(password);
                        started.Add(Reporting(activationCode, insight));
                        started.Last().Start();
                    }

                    WaitFor(() => broker.Groups.Values.Contains("SRV-3"));
                    Thread.Sleep(200);
                    Assert.Equal(1, broker.Joins);
                }
                finally
                {
                    started.ForEach(r => r.Dispose());
                    MonoTrustStore.Untrust(broker.Certificate);
                }
            }
        }

        [Fact]
        public void ReportLogger_LogsEverySourceItReads_FromConfigJsonAndTheLogWarehouse()
        {
            // the log warehouse as the core starts it when LogFileLocation is set, and the core's data sources over it
            new DorsaTra.AccessProxy().DALStartup(_folder);
            var warehouse = DataSourcesBuilder.Build(_folder, TimeSpan.FromDays(90), new global::Server.Data.TransformFactory(), new NullLastIdService(),
                new global::Server.Data.StreamableDataSourceConfig(), new FileSourceStatusService(), () => true);
            var appender = new MemoryAppender();
            var logger = (log4net.Repository.Hierarchy.Logger)LogManager.GetLogger(typeof(PollingReportDataLogger).Assembly, "ReportingLogger").Logger;
            logger.AddAppender(appender);
            logger.Level = Level.Info;
            logger.Repository.Configured = true;
            try
            {
                using (var reporting = Reporting("SRV-9", new JObject { ["address"] = "127.0.0.1", ["hub_port"] = "4443" }, warehouse))
                {
                    var reportLogger = new PollingReportDataLogger(reporting.DataProvider);
                    reportLogger.TimerExpired();
                    reportLogger.Stop();
                }

                var logged = appender.GetEvents().Select(e => e.RenderedMessage).ToList();
                Assert.Equal(16, logged.Count);
                Assert.Contains(logged, m => m.Contains("[capture_types]") && m.Contains("id,\t type"));
                Assert.Contains(logged, m => m.Contains("[configuration]") && m.Contains("hub_port,\t 4443") && m.Contains("server_id,\t SRV-9"));
                Assert.Contains(logged, m => m.Contains("Showing 0/0 rows\n[captures]\nid,\t host"));
                Assert.Contains(logged, m => m.Contains("Showing 0/0 rows\n[]"));
            }
            finally
            {
                logger.RemoveAppender(appender);
            }
        }

        [Fact]
        public void EmailAlerts_SendTheQueueOnTheirOwn_AfterThePeriodSetBesideTheProgram()
        {
            File.WriteAllText(Path.Combine(_folder, "emailpostingperiodsecs.txt"), "1");
            using (var smtp = new BackgroundServiceTests.SmtpListener())
            using (var alerts = new EmailAlerts(_folder, new clsEmailSettings { ServerAddress = "127.0.0.1", Port = smtp.Port, MailFrom = "server@school.example" }))
            {
                alerts.AddEmailAlertToQueue("head@school.example", "Capture alert", "a violation");

                WaitFor(() => { lock (smtp.Messages) return smtp.Messages.Count > 0; });
                Assert.Contains("Subject: Capture alert", smtp.Messages.Single());
            }
        }
    }
}
