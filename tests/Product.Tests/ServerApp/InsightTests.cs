using System;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using ServerApp;
using ServerApp.Reporting;
using Xunit;

namespace Product.Tests.ServerApp
{
    public class InsightTests : IDisposable
    {
        static readonly string ServerData = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data");
        readonly ServerAppAdapter _adapter = new ServerAppAdapter();
        readonly string _dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "insight-" + Guid.NewGuid().ToString("N"))).FullName;
        readonly string _certificateName = "broker-" + Guid.NewGuid().ToString("N") + ".pfx";

        public InsightTests()
        {
            _adapter.TaltetraSettings.LogFileLocation = _dir;
            using (var c = new SQLiteConnection($"Data Source={Path.Combine(_dir, DataProviders.GroupDatabaseLocation)};Version=3"))
            {
                c.Open();
                using (var cmd = c.CreateCommand())
                {
                    cmd.CommandText = "CREATE TABLE Groups (ID INTEGER PRIMARY KEY, GroupGuid TEXT, GroupName TEXT, GroupType INTEGER);" +
                                      "INSERT INTO Groups VALUES (7, 'g7', 'Year 7', 0), (9, 'g9', 'Printing Disabled', 0)";
                    cmd.ExecuteNonQuery();
                }
            }
        }

        public void Dispose()
        {
            SQLiteConnection.ClearAllPools();
            Directory.Delete(_dir, true);
            foreach (var file in new[] { "InsightUsers.dat", "InsightUsersToGroups.dat", _certificateName })
                File.Delete(Path.Combine(ServerData, file));
        }

        // A PKCS#12 file holding a certificate issued by the given name (self-signed), with its key.
        string Certificate(string issuer, string password)
        {
            var random = new SecureRandom();
            var generator = new RsaKeyPairGenerator();
            generator.Init(new KeyGenerationParameters(random, 2048));
            var keys = generator.GenerateKeyPair();
            var builder = new X509V3CertificateGenerator();
            builder.SetSerialNumber(BigInteger.One);
            builder.SetIssuerDN(new X509Name(issuer));
            builder.SetSubjectDN(new X509Name(issuer));
            builder.SetNotBefore(DateTime.UtcNow.AddDays(-1));
            builder.SetNotAfter(DateTime.UtcNow.AddDays(1));
            builder.SetPublicKey(keys.Public);
            var store = new Pkcs12StoreBuilder().Build();
            store.SetKeyEntry("client", new AsymmetricKeyEntry(keys.Private),
                new[] { new X509CertificateEntry(builder.Generate(new Asn1SignatureFactory("SHA256WITHRSA", keys.Private, random))) });
            var path = Path.Combine(_dir, _certificateName);
            using (var file = File.Create(path)) store.Save(file, password.ToCharArray(), random);
            return path;
        }

        [Fact]
        public void BrokerSettings_SavedToConfigJsonAndReadBackWithDefaults()
        {
            var config = Path.Combine(_dir, "config.json");
            var model = new InsightConfiguration(_adapter, config);
            model.LoadBrokerSettings();
            Assert.Equal("https://databroker.example:443", model.ConfiguredBrokerAddress);

            var broker = model.BrokerConfiguration;
            broker.SchoolId = "S1";
            broker.HubPort = "8443";
            model.SaveBrokerConfiguration(broker);
            var again = new InsightConfiguration(_adapter, config);
            again.LoadBrokerSettings();
            Assert.Equal(("S1", "https://databroker.example:8443"), (again.BrokerConfiguration.SchoolId, again.ConfiguredBrokerAddress));

            File.WriteAllText(config, "{\"insight\": {\"school_id\": \"S2\"}}");
            again.LoadBrokerSettings();
            Assert.Equal(("S2", "443", true), (again.BrokerConfiguration.SchoolId, again.BrokerConfiguration.HubPort, again.BrokerConfiguration.ProvideCapturesOnly));
        }

        [Fact]
        public void Certificate_FromDataBrokerCA_IsCopiedToTheServerAndItsCredentialsSent()
        {
            Directory.CreateDirectory(ServerData);
            var model = new InsightConfiguration(_adapter, Path.Combine(_dir, "config.json"));

            Assert.True(model.TrySaveCertificate(Certificate("CN=DataBrokerCA", "pw"), "pw"));

            var onServer = Path.Combine(ServerData, _certificateName);
            Assert.True(File.Exists(onServer));
            Assert.Equal(onServer, model.CertificatePath);
            Assert.Equal(new[] { "SAVE_DATABROKERCLIENT_CREDENTIALS\u0002" + onServer + "\u0001pw" }, _adapter.Sent);
        }

        [Fact]
        public void Certificate_FromAnotherIssuer_IsRefused()
        {
            var model = new InsightConfiguration(_adapter, Path.Combine(_dir, "config.json"));

            Assert.Throws<CertificateErrorException>(() => model.TrySaveCertificate(Certificate("CN=Someone", "pw"), "pw"));
            Assert.Empty(_adapter.Sent);
            Assert.Equal("", model.CertificatePath);
        }

        class Page
        {
            public readonly ListViewEx Users = new ListViewEx(), Groups = new ListViewEx();
            public readonly ButtonX Add = new ButtonX(), Apply = new ButtonX();
            public readonly CheckBoxX Enabled = new CheckBoxX();
            public readonly TextBoxX NewUser = new TextBoxX();
            public readonly LabelX Status = new LabelX(), Symbol = new LabelX();
            public readonly InsightConfigurationController Controller;

            public Page(ServerAppAdapter adapter)
            {
                Users.CreateControl();
                Groups.CreateControl();
                Controller = new InsightConfigurationController(adapter, Users, new ButtonX(), new ButtonX(), new TextBoxX(), new TextBoxX(), Enabled, Apply, Add,
                    new ButtonX(), NewUser, Groups, new ButtonX(), new LabelX(), new TextBoxX(), new TextBoxX(), new TextBoxX(), Status, Symbol);
            }
        }

        [Fact]
        public void Unlicensed_ThePageIsDisabled()
        {
            _adapter.Handlers["IS_INSIGHT_LICENCED"] = p => "false";
            var page = new Page(_adapter);

            Assert.Equal("Insight not licenced", page.Status.Text);
            Assert.False(page.Apply.Enabled);
            Assert.False(page.Add.Enabled);
            Assert.Equal("\uF00D", page.Symbol.Symbol);
            Assert.DoesNotContain("GET_DATABROKERCLIENT_STATUS", _adapter.SentCommands);
        }
    }
}
