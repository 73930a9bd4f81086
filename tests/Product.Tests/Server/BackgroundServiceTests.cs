using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using ApplicationDataDLL;
using GarneRo.Core;
using GarneRo.Core.Stats;
using Server;
using Server.AutoUpdater;
using Server.CloudBroadcast;
using Server.Controllers;
using Server.Email;
using Server.Reporting;
using Server.Services.Stats;
using Xunit;

namespace Product.Tests.Server
{
    public class BackgroundServiceTests : IDisposable
    {
        private readonly ServerFixture _fixture = new ServerFixture();

        public void Dispose() => _fixture.Dispose();

        // A minimal SMTP server on 127.0.0.1 that records each message's envelope and data.
        internal sealed class SmtpListener : IDisposable
        {
            private readonly TcpListener _listener = new TcpListener(IPAddress.Loopback, 0);
            public readonly List<string> Messages = new List<string>();
            public int Port => ((IPEndPoint)_listener.LocalEndpoint).Port;

            public SmtpListener()
            {
                _listener.Start();
                Task.Run(() =>
                {
                    try
                    {
                        while (true) Serve(_listener.AcceptTcpClient());
                    }
                    catch (Exception) { }
                });
            }

            private void Serve(TcpClient client)
            {
                using (client)
                using (var reader = new StreamReader(client.GetStream()))
                using (var writer = new StreamWriter(client.GetStream()) { AutoFlush = true, NewLine = "\r\n" })
                {
                    var message = new List<string>();
                    writer.WriteLine("220 localhost");
                    string line;
                    while ((line = reader.ReadLine()) != null)
                    {
                        var verb = line.Split(' ')[0].ToUpperInvariant();
                        if (verb == "DATA")
                        {
                            writer.WriteLine("354 go on");
                            while ((line = reader.ReadLine()) != ".") message.Add(line);
                            lock (Messages) Messages.Add(string.Join("\n", message));
                            message.Clear();
                            writer.WriteLine("250 queued");
                        }
                        else if (verb == "QUIT") { writer.WriteLine("221 bye"); return; }
                        else { if (verb == "MAIL" || verb == "RCPT") message.Add(line); writer.WriteLine("250 ok"); }
                    }
                }
            }

            public void Dispose() => _listener.Stop();
        }

        [Fact]
        public void EmailAlerts_QueuedAlertsToOneRecipient_GoAsOneMailThroughTheSmtpServer()
        {
            using (var smtp = new SmtpListener())
            using (var alerts = new EmailAlerts(_fixture.Folder, new clsEmailSettings { ServerAddress = "127.0.0.1", Port = smtp.Port, MailFrom = "server@school.example" }) { SpamCooldown = TimeSpan.Zero })
            {
                alerts.AddEmailAlertToQueue("head@school.example", "Capture alert", "first");
                alerts.AddEmailAlertToQueue("HEAD@school.example", "ignored subject", "second");
                alerts.AddEmailAlertAsNew("it@school.example", "Licence", "third");

                alerts.SendEmailTimerElapsed(null, null);

                Assert.Equal(2, smtp.Messages.Count);
                var head = smtp.Messages.Single(m => m.Contains("<head@school.example>"));
                Assert.Contains("MAIL FROM:<server@school.example>", head);
                Assert.Contains("Subject: Capture alert", head);
                Assert.Contains("first<br><br>second", head);
                Assert.Contains(smtp.Messages, m => m.Contains("<it@school.example>") && m.Contains("Subject: Licence"));

                alerts.SendEmailTimerElapsed(null, null);
                Assert.Equal(2, smtp.Messages.Count);
            }
        }

        [Fact]
        public void EmailAlerts_WithoutAMailServer_DropTheQueuedAlerts()
        {
            using (var smtp = new SmtpListener())
            {
                var settings = new clsEmailSettings { Port = smtp.Port, MailFrom = "server@school.example" };
                using (var alerts = new EmailAlerts(_fixture.Folder, settings))
                {
                    alerts.AddEmailAlertToQueue("head@school.example", "Capture alert", "first");
                    alerts.SendEmailTimerElapsed(null, null);
                    alerts.UpdateSettings(new clsEmailSettings { ServerAddress = "127.0.0.1", Port = smtp.Port, MailFrom = "server@school.example" });
                    alerts.SendEmailTimerElapsed(null, null);
                }
                Assert.Empty(smtp.Messages);
            }
        }

        [Fact]
        public void ZipUpdateWatcher_CallsBackWithTheChangedFile()
        {
            var folder = Directory.CreateDirectory(_fixture.Folder).FullName;
            var zip = Path.Combine(folder, "update.zip");
            File.WriteAllText(zip, "v1");
            var changed = new ManualResetEventSlim();
            string reported = null;
            new ZipUpdateWatcher().Watch(folder, "update.zip", path => { reported = path; changed.Set(); });

            File.WriteAllText(zip, "v2");

            Assert.True(changed.Wait(TimeSpan.FromSeconds(20)));
            Assert.Equal(zip, reported);
        }

        [Fact]
        public void BroadcastSessions_AClientJoiningANewBroadcastLeavesItsOldOne()
        {
            var sessions = new BroadcastSessions();
            sessions.Add(new BroadcastDetails { BroadcastId = "b1", ClientIds = new[] { 1, 2 } }, d => { });
            sessions.Add(new BroadcastDetails { BroadcastId = "b2", ClientIds = new[] { 2 } }, d => { });

            Assert.Equal("b1", sessions.GetBroadcastId(1));
            Assert.Equal("b2", sessions.GetBroadcastId(2));
            Assert.Equal(new[] { 1 }, sessions.GetDetails("b1").ClientIds);

            sessions.Add(new BroadcastDetails { BroadcastId = "b3", ClientIds = new[] { 1 } }, d => { });
            Assert.False(sessions.HasBroadcastId("b1"));
            Assert.Equal("", sessions.GetBroadcastId(9));
        }

        private class ManualTimer : ITimerWrapper
        {
            public event Action TimerExpired;
            public TimeSpan Period { get; set; }
            public void Start() { }
            public void Stop() { }
            public void Fire() => TimerExpired?.Invoke();
        }

        private class MemoryPersister<T> : IDeviceStatsPersister<T>
        {
            public Dictionary<string, T> Saved;
            public Dictionary<string, T> Load() => null;
            public void Save(Dictionary<string, T> details) => Saved = new Dictionary<string, T>(details);
        }

        [Fact]
        public void DeviceStats_FromAClientsMessage_ReachTheStoresAndAreSavedOnTheTimer()
        {
            var handler = new TestMessageHandler();
            var timer = new ManualTimer();
            var persister = new MemoryPersister<GeoLocation>();
            var geo = new DeviceStatsStore<GeoLocation>(persister, timer, _fixture.Clients);
            var storage = new DeviceStorageService();
            var stats = new ClientStatsMessageHandler(handler);
            stats.RegisterConsumer(typeof(GeoLocation), geo);
            stats.RegisterConsumer(typeof(DriveStats), storage);
            stats.RegisterWithMessageHandler();

            handler.Handlers["DEVICESTATS"](new MessageParams(id => _fixture.Clients.GetClientById(id))
            {
                ClientSocketID = 1,
                TheData = "{\"DriveStats\":{\"Capacity\":1000,\"FreeSpace\":50},\"GeoLocation\":{\"Longitude\":1.5,\"Latitude\":52.0}}"
            });

            Assert.Equal(new[] { 1 }, storage.GetDeviceIdsWithFreeSpaceLessThan(10));
            Assert.Empty(storage.GetDeviceIdsWithFreeSpaceLessThan(4));
            var geoStats = Assert.Single(geo.GetStats(new[] { 1 }));
            Assert.Equal(52.0, (double)geoStats.Data["Latitude"]);
            timer.Fire();
            Assert.Equal(1.5, persister.Saved["PC1"].Longitude);
        }

        [Fact]
        public void DeviceStats_OfAnUnmanagedChromebook_SkipItsLocationAndKeepTheRest()
        {
            var handler = new TestMessageHandler();
            var geo = new DeviceStatsStore<GeoLocation>(new MemoryPersister<GeoLocation>(), new ManualTimer(), _fixture.Clients);
            var storage = new DeviceStorageService();
            var stats = new ClientStatsMessageHandler(handler);
            stats.RegisterConsumer(typeof(GeoLocation), geo);
            stats.RegisterConsumer(typeof(DriveStats), storage);
            stats.RegisterWithMessageHandler();
            _fixture.Clients.All.Add(new TestClient { ID = 2, ComputerName = "CB2", OperatingSystem = OperatingSystemType.ChromeOS });

            handler.Handlers["DEVICESTATS"](new MessageParams(id => _fixture.Clients.GetClientById(id))
            {
                ClientSocketID = 2,
                TheData = "{\"GeoLocation\":{\"Longitude\":1.5,\"Latitude\":52.0},\"DriveStats\":{\"Capacity\":1000,\"FreeSpace\":50}}"
            });

            Assert.Empty(geo.GetStats(new[] { 2 }));
            Assert.Equal(new[] { 2 }, storage.GetDeviceIdsWithFreeSpaceLessThan(10));
        }

        [Fact]
        public void PollingDataImporter_ReadsTheDataBrokerCertificateFile()
        {
            var file = Path.Combine(Directory.CreateDirectory(_fixture.Folder).FullName, "certificate.txt");
            var importer = new ClientCertificateInfoImporter(file);
            var received = new List<string>();
            importer.NewClientCertificateInfo += (name, password) => received.Add(name + "/" + password);

            using (var poller = new PollingDataImporter(new[] { importer }))
            {
                poller.TimerExpired();
                File.AppendAllText(file, "\nbroker.pfx, s3cret\n");
                poller.TimerExpired();
                poller.TimerExpired();
            }

            Assert.Equal(new[] { "broker.pfx/s3cret" }, received);
        }

        [Fact]
        public void MessageTask_RunsSendReceiveAndFileWork()
        {
            var done = new CountdownEvent(3);
            MessageTask.RunSend(() => done.Signal());
            MessageTask.RunReceived(() => done.Signal());
            MessageTask.RunFileIO(() => done.Signal());

            Assert.True(done.Wait(TimeSpan.FromSeconds(10)));
        }
    }

    [Collection("WMI data file")]
    public class WmiDumperTests : IDisposable
    {
        private readonly string _file = Path.GetTempFileName();

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("WMI_DATA_FILE", null);
            File.Delete(_file);
        }

        [Fact]
        public void WmiDumper_WritesEachPropertyOfEachClassAsACsvRow()
        {
            File.WriteAllText(_file, "<Wmi><Instance class=\"Win32_BIOS\"><Property name=\"SerialNumber\">SN-42</Property>" +
                "<Property name=\"BiosCharacteristics\" type=\"uint16[]\"><Item>4</Item><Item>7</Item></Property></Instance></Wmi>");
            Environment.SetEnvironmentVariable("WMI_DATA_FILE", _file);
            var text = new StringWriter();

            new WmiDumper("Win32_BIOS", "Win32_Processor").Dump(text);

            Assert.Equal(new[] { "WmiClassName,WmiPropertyName,WmiPropertyValue", "Win32_BIOS,SerialNumber,SN-42", "Win32_BIOS,BiosCharacteristics,[4;7]" },
                text.ToString().Split(new[] { Environment.NewLine }, StringSplitOptions.RemoveEmptyEntries));
        }
    }
}
