using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Xml;
using NetFwTypeLib;
using SecurityCenterReader;
using SecurityCenterReader.NetCfg;
using SecurityCenterReader.SecurityCenterWmi;
using Xunit;

namespace Product.Tests.Tools
{
    /// <summary>
    /// The console tools 041, 051 and 001, each run under Mono as its own process on input the test writes:
    /// WMI instances (stubs/Wmi), Windows Update catalogue (stubs/WUApiLib), present devices (stubs/NewDev).
    /// </summary>
    public class ToolsTests : IDisposable
    {
        private readonly string _dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "tools" + Guid.NewGuid().ToString("N"))).FullName;

        public void Dispose()
        {
            Directory.Delete(_dir, true);
        }

        /// <summary>The program's own build output: &lt;repo&gt;/&lt;part&gt;/src/bin/&lt;configuration&gt;/</summary>
        private static string ProgramDir(string part)
        {
            var testDir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar));
            var root = testDir;
            while (!File.Exists(Path.Combine(root.FullName, "Product.slnx"))) root = root.Parent;
            return Path.Combine(root.FullName, part, "src", "bin", testDir.Name);
        }

        private static string Run(string exe, string args, IDictionary<string, string> env = null)
        {
            var psi = new ProcessStartInfo("mono", "\"" + exe + "\" " + args) { UseShellExecute = false, RedirectStandardOutput = true };
            foreach (var pair in env ?? new Dictionary<string, string>()) psi.EnvironmentVariables[pair.Key] = pair.Value;
            using (var p = Process.Start(psi))
            {
                string output = p.StandardOutput.ReadToEnd();
                Assert.True(p.WaitForExit(60000));
                return output;
            }
        }

        private string Write(string name, string content)
        {
            string path = Path.Combine(_dir, name);
            File.WriteAllText(path, content.Replace('\'', '"'));
            return path;
        }

        private static string SecurityCenterReaderExe => Path.Combine(ProgramDir("041_SecurityCenterReader"), "SecurityCenterReader.exe");
        private static string WuaCheckerExe => Path.Combine(ProgramDir("051_WuaChecker"), "WuaChecker.exe");

        [Fact]
        public void SecurityCenterReader_WritesProductsFromSecurityCenterAndDefender()
        {
            // the product in both Security Center namespaces: which one is read follows the OS major version
            const string av = "<Instance class='AntiVirusProduct'><Property name='displayName'>Guard AV</Property>"
                + "<Property name='productState' type='uint32'>266240</Property></Instance>";
            string wmi = Write("wmi.xml", "<Wmi><Namespace path='root\\SecurityCenter'>" + av + "</Namespace><Namespace path='root\\SecurityCenter2'>" + av
                + "</Namespace><Namespace path='root\\Microsoft\\Windows\\Defender'>"
                + "<Instance class='MSFT_MpComputerStatus'><Property name='AntivirusEnabled' type='boolean'>true</Property>"
                + "<Property name='RealTimeProtectionEnabled' type='boolean'>false</Property><Property name='AMProductVersion'>4.18.1</Property></Instance>"
                + "<Instance class='MSFT_MpThreat'><Property name='TypeID' type='uint8'>3</Property></Instance></Namespace></Wmi>");
            string cfg = Write("toolcfg_additionalapplication.xml",
                "<Products><Product><IsInstalled><DisplayName>^guard</DisplayName></IsInstalled><Interfaces><Interface>IFirewall</Interface></Interfaces></Product></Products>");
            string outFile = Path.Combine(_dir, "out.xml");

            Run(SecurityCenterReaderExe, "--OutFilePath=" + outFile + " --CfgFilePath=" + cfg, new Dictionary<string, string> { { "WMI_DATA_FILE", wmi } });

            var doc = new XmlDocument();
            doc.Load(outFile);
            XmlNode guard = doc.SelectSingleNode("/Data/Products/Product[Names/Name='Guard AV']");
            Assert.Equal("1", guard.SelectSingleNode("IAntivirus/CheckRTP").InnerText);
            Assert.Equal("1", guard.SelectSingleNode("IFirewall/IsFirewallEnabled").InnerText);
            XmlNode defender = doc.SelectSingleNode("/Data/Products/Product[Names/Name='Windows Defender']");
            Assert.Equal("4.18.1", defender.SelectSingleNode("Version").InnerText);
            Assert.Equal("0", defender.SelectSingleNode("IAntivirus/CheckRTP").InnerText);
            Assert.Equal("3", defender.SelectSingleNode("IAntivirus/GetThreatLogEx/Threat/ThreatType").InnerText);
        }

        [Fact]
        public void SecurityCenterReader_WithoutOutFilePath_PrintsUsage()
        {
            Assert.Equal("Specify --OutFilePath=<outputfile> arg for output file.", Run(SecurityCenterReaderExe, "--CfgFilePath=x").Trim());
        }

        private class NoProductsSearch : WMISecurityCenterSearch
        {
            public override IList<NameValueCollection> QueryWMI(string nameSpaceWMI, string className, SecurityCenterReader.Xml.Data securityCenterResult)
            {
                return null;
            }
        }

        private class FirewallOnChecker : NetCfgFirewallChecker, INetFwMgr, INetFwPolicy, INetFwProfile
        {
            public override INetFwMgr GetNetFwMgr(SecurityCenterReader.Xml.Data securityCenterResult) => this;
            public INetFwPolicy LocalPolicy => this;
            public INetFwProfile CurrentProfile => this;
            public bool FirewallEnabled { get; set; } = true;
        }

        [Fact]
        public void SecurityCenterReader_NoFirewallInWmi_FallsBackToFirewallManager()
        {
            var data = new SecurityCenterReaderFunctions(new FirewallOnChecker(), new NoProductsSearch()).ReadSecurityCenter();

            var firewall = data.Products.Single(p => p.Firewall != null);
            Assert.Equal("Windows Firewall", firewall.Names.Single());
            Assert.Equal(1, firewall.Firewall.IsFirewallEnabled);
        }

        [Fact]
        public void WuaChecker_WritesInstalledAndMissingUpdates()
        {
            string wua = Write("wua.xml", "<WindowsUpdate resultCode='orcSucceededWithErrors'><Warning>Server unreachable</Warning>"
                + "<Update id='u-1' revision='201' installed='true'><Bundled id='b-1' revision='1' /></Update>"
                + "<Update id='u-2' revision='100'><Superseded id='s-9' /></Update></WindowsUpdate>");
            string outFile = Path.Combine(_dir, "wua-out.xml");

            Run(WuaCheckerExe, "--OutFilePath=" + outFile, new Dictionary<string, string> { { "WUA_DATA_FILE", wua } });

            Assert.Equal("<MissPatchOpWuaResponse><WuaResponseResult value=\"true\" /><lansswuaclientresponse><Updates>"
                + "<Update IsInstalled=\"1\" UpdateID=\"u-1\" RevisionNumber=\"201\"><BundledUpdates><BundledUpdate UpdateID=\"b-1\" RevisionNumber=\"1\" /></BundledUpdates></Update>"
                + "<Update IsInstalled=\"0\" UpdateID=\"u-2\" RevisionNumber=\"100\"><SupersededUpdates><SupersededUpdate UpdateID=\"s-9\" /></SupersededUpdates></Update>"
                + "</Updates></lansswuaclientresponse><MessagesForTableErrors><Message>Server unreachable</Message></MessagesForTableErrors>",
                File.ReadAllText(outFile).Split(new[] { "<WuaLogEntries>" }, StringSplitOptions.None)[0]);
        }

        [Fact]
        public void WuaChecker_WithoutOutFilePath_PrintsUsageAndWritesNothing()
        {
            string output = Run(WuaCheckerExe, "", new Dictionary<string, string> { { "WUA_DATA_FILE", Write("wua.xml", "<WindowsUpdate />") } });

            Assert.StartsWith("Specify --OutFilePath=<outputfile> arg for output file.", output);
            Assert.Equal(new[] { "wua.xml" }, Directory.GetFiles(_dir).Select(Path.GetFileName));
        }

        [Fact]
        public void DPMSDriverInstaller_InstallsDriverOnPresentMonitorOnly()
        {
            string app = Directory.CreateDirectory(Path.Combine(_dir, "app")).FullName;
            string store = Directory.CreateDirectory(Path.Combine(_dir, "store")).FullName;
            foreach (string file in Directory.GetFiles(ProgramDir("001_DPMSDriverInstaller")))
                File.Copy(file, Path.Combine(app, Path.GetFileName(file)));
            File.WriteAllText(Path.Combine(app, "DPMSMonitor.inf"), "[Version]\r\nSignature=\"$Windows NT$\"\r\n");
            string exe = Path.Combine(app, "DPMSDriverInstaller.exe");

            string absent = Run(exe, "", new Dictionary<string, string> { { "DEVICE_HARDWARE_IDS", "PCI\\VEN_8086" }, { "DRIVER_STORE_DIR", store } });
            string present = Run(exe, "", new Dictionary<string, string> { { "DEVICE_HARDWARE_IDS", "PCI\\VEN_8086;*PNP09FF" }, { "DRIVER_STORE_DIR", store } });

            Assert.Equal("No Plug and Play monitor found", absent.Trim());
            Assert.Equal("DPMS monitor driver updated", present.Trim());
            Assert.Equal(File.ReadAllText(Path.Combine(app, "DPMSMonitor.inf")), File.ReadAllText(Path.Combine(store, "oem0.inf")));
        }
    }
}
