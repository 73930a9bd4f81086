using System;
using System.Diagnostics;
using System.DirectoryServices;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using ActiveDirectory;
using ApplicationDataDLL;
using GarneRo.Core;
using Xunit;

namespace Product.Tests.Policy
{
    // Debian's slapd on 127.0.0.1 stands in for the domain controller, loaded with a small directory.
    public sealed class SlapdFixture : IDisposable
    {
        public const string Admin = "cn=admin,dc=school,dc=test", Password = "secret";
        private readonly string _dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "slapd-" + Guid.NewGuid().ToString("N"))).FullName;
        private readonly Process _slapd;
        public readonly int Port;

        public SlapdFixture()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            Port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            Directory.CreateDirectory(Path.Combine(_dir, "db"));
            var conf = Path.Combine(_dir, "slapd.conf");
            File.WriteAllText(conf, string.Join("\n", "include /etc/ldap/schema/core.schema", "include /etc/ldap/schema/cosine.schema",
                "modulepath /usr/lib/ldap", "moduleload back_mdb", $"pidfile {_dir}/slapd.pid", "database mdb",
                "suffix \"dc=school,dc=test\"", $"rootdn \"{Admin}\"", $"rootpw {Password}", $"directory {_dir}/db", ""));
            File.WriteAllText(Path.Combine(_dir, "data.ldif"), string.Join("\n",
                "dn: dc=school,dc=test", "objectClass: dcObject", "objectClass: organization", "dc: school", "o: School", "",
                "dn: ou=Staff,dc=school,dc=test", "objectClass: organizationalUnit", "ou: Staff", "",
                "dn: cn=Teachers,ou=Staff,dc=school,dc=test", "objectClass: groupOfNames", "cn: Teachers", $"member: {Admin}", ""));
            Run("/usr/sbin/slapadd", $"-f {conf} -l {_dir}/data.ldif").WaitForExit();
            _slapd = Run("/usr/sbin/slapd", $"-f {conf} -h ldap://127.0.0.1:{Port}/ -d 0");
            for (var i = 0; i < 100; i++, Thread.Sleep(50))
                try { using (new TcpClient("127.0.0.1", Port)) return; } catch (SocketException) { }
        }

        private static Process Run(string file, string args) =>
            Process.Start(new ProcessStartInfo(file, args) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true });

        public void Dispose()
        {
            try { _slapd.Kill(); _slapd.WaitForExit(); } catch { }
            Directory.Delete(_dir, true);
        }
    }

    public class ActiveDirectoryTests : IClassFixture<SlapdFixture>
    {
        private readonly SlapdFixture _ldap;
        public ActiveDirectoryTests(SlapdFixture ldap) { _ldap = ldap; }

        [Fact]
        public void ADConnectionString_BuildsLdapPathsFromServerDomainFqdnAndLdaps()
        {
            Assert.Equal("LDAP://dc01/DC=school,DC=local", new ADConnectionString("dc01", "school.local").LDAPConnectionString);
            Assert.Equal("LDAP://dc01", new ADConnectionString("dc01", "").LDAPConnectionString);
            var secure = new ADConnectionString("dc01:636", "school.local");
            Assert.True(secure.IsSecure);
            Assert.Equal("LDAP://dc01:636/DC=school,DC=local", secure.LDAPConnectionString);
            var fqdn = ADConnectionString.BuildSecureFQDN("dc01.school.local");
            Assert.Equal("dc01:636", fqdn.ServerName);
            Assert.Equal("school.local", fqdn.Domain);
            Assert.Equal("LDAP://dc01", ADConnectionString.BuildADConnectionString("dc01:636").LDAPConnectionString);
        }

        [Fact]
        public void ExtractSettingsFromMessage_FillsTheAdSettings()
        {
            var settings = new clsTaltetraSettings();
            ADSettings.ExtractSettingsFromMessage(settings, new[] { "school.local", "dc01", "admin", "pw", "true", "false", "true" });
            Assert.Equal("school.local", settings.ActiveDirectoryDomain);
            Assert.Equal("dc01", settings.ActiveDirectoryComputer);
            Assert.Equal("admin", settings.ActiveDirectoryUsername);
            Assert.Equal("pw", settings.ActiveDirectoryPassword);
            Assert.True(settings.MobileDevicesSyncWithActiveDirectory);
            Assert.False(settings.ActiveDirectoryUseFQDN);
            Assert.True(settings.LogonIOSDevices);

            ADSettings.ExtractADSettings(settings, ADConnectionString.BuildFQDN("dc02.north.school.local"));
            Assert.Equal("dc02", settings.ActiveDirectoryComputer);
            Assert.Equal("north.school.local", settings.ActiveDirectoryDomain);
            Assert.True(settings.ActiveDirectoryUseFQDN);
        }

        [Fact]
        public void GetOusFromConnectionString_SplitsOnUnescapedCommas()
        {
            Assert.Equal(new[] { "year 7", "pupils, lower" },
                ADSettings.GetOusFromConnectionString(@"LDAP://dc01/OU=Year 7,OU=Pupils\, Lower,DC=school,DC=local"));
        }

        [Fact]
        public void DirectoryEntryFactories_DropRedactedCredentialsAndUseAdvancedSettings()
        {
            using (var redacted = ADSettings.DirectoryEntryFromServerAndDomain("dc01/", "school.local", "admin", ADSettings.RedactedSetting))
            {
                Assert.Equal("LDAP://dc01/DC=school,DC=local", redacted.Path);
                Assert.Null(redacted.Username);
            }
            var advanced = new AdvancedActiveDirectorySettings { ConnectionString = "LDAP://dc09/OU=Staff,DC=school,DC=local", AuthenticationType = AuthenticationTypes.Secure };
            using (var entry = ADSettings.DirectoryEntryFromSettings(new clsTaltetraSettings { ActiveDirectoryComputer = "dc01", ActiveDirectoryUsername = "admin", ActiveDirectoryPassword = "pw", AdvancedActiveDirectorySettings = advanced }))
            {
                Assert.Equal(advanced.ConnectionString, entry.Path);
                Assert.Equal("admin", entry.Username);
                Assert.Equal(AuthenticationTypes.Secure, entry.AuthenticationType);
            }
            using (var entry = ADSettings.DirectoryEntryFromServerAndPath("dc01", "CN=Users,DC=school,DC=local", "admin", "pw"))
                Assert.Equal("LDAP://dc01/CN=Users,DC=school,DC=local", entry.Path);
        }

        [Fact]
        public void TestADSettings_BindsAndSearchesTheDirectory()
        {
            var settings = new clsTaltetraSettings { ActiveDirectoryComputer = "localhost:" + _ldap.Port, ActiveDirectoryDomain = "school.test", ActiveDirectoryUsername = SlapdFixture.Admin, ActiveDirectoryPassword = SlapdFixture.Password };
            Assert.True(ADSettings.TestADSettings(settings));
            settings.ActiveDirectoryPassword = "wrong";
            Assert.False(ADSettings.TestADSettings(settings));
        }
    }
}
