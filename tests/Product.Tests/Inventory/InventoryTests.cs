using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using InventoryDllTest;
using Microsoft.Win32;
using Xunit;

namespace Product.Tests.Inventory
{
    /// <summary>
    /// 029's inventory collected through the WMI stand-in (stubs/Wmi, instances from WMI_DATA_FILE) and the registry,
    /// decoded back and queried. InventoryManager is a singleton and the data file is process-wide: one collection.
    /// </summary>
    [Collection("WMI data file")]
    public class InventoryTests : IDisposable
    {
        private const string WmiData = @"<Wmi>
  <Instance class='Win32_BaseBoard'>
    <Property name='Manufacturer'>Contoso</Property><Property name='Name'>Base Board</Property>
    <Property name='SerialNumber'>SN-42</Property><Property name='HostingBoard' type='boolean'>true</Property>
  </Instance>
  <Instance class='Win32_Fan'><Property name='Name'>Fan A</Property><Property name='Availability' type='uint16'>3</Property></Instance>
  <Instance class='Win32_Fan'><Property name='Name'>Fan B</Property><Property name='Availability' type='uint16'>8</Property></Instance>
  <Instance class='Win32_BIOS'>
    <Property name='Name'>BIOS 1.0</Property><Property name='ReleaseDate' type='datetime'>20190315000000.000000+000</Property>
    <Property name='BIOSCharacteristics' type='uint16[]'><Item>7</Item><Item>32</Item></Property>
  </Instance>
  <Instance class='Win32_ComputerSystem'>
    <Property name='Name'>PC-7</Property><Property name='Model'>Model 7</Property><Property name='DomainRole' type='uint16'>1</Property>
  </Instance>
  <Instance class='Win32_Process'>
    <Property name='Name'>explorer.exe</Property>
    <Method name='GetOwner' returnValue='0'><Out>pupil</Out><Out>SCHOOL</Out></Method>
  </Instance>
  <Instance class='Win32_Group'><Property name='SID'>S-1-5-32-544</Property><Property name='Domain'>PC-7</Property><Property name='Name'>Administrators</Property></Instance>
  <Instance class='Win32_GroupUser'>
    <Property name='GroupComponent'>\\PC-7\root\cimv2:Win32_Group.Domain=""PC-7"",Name=""Administrators""</Property>
    <Property name='PartComponent'>\\PC-7\root\cimv2:Win32_UserAccount.Domain=""PC-7"",Name=""teacher""</Property>
  </Instance>
  <Instance class='Win32_NetworkAdapter'><Property name='Name'>Wired</Property><Property name='NetConnectionStatus' type='uint16'>2</Property></Instance>
  <Instance class='Win32_NetworkAdapter'><Property name='Name'>Wireless</Property><Property name='NetConnectionStatus' type='uint16'>7</Property></Instance>
  <Instance class='Win32_DiskDrive'><Property name='DeviceID'>\\.\PHYSICALDRIVE0</Property><Property name='Model'>Disk 0</Property></Instance>
  <Instance class='Win32_DiskDriveToDiskPartition'>
    <Property name='Antecedent'>\\PC-7\root\cimv2:Win32_DiskDrive.DeviceID=""\\\\.\\PHYSICALDRIVE0""</Property>
    <Property name='Dependent'>\\PC-7\root\cimv2:Win32_DiskPartition.DeviceID=""Disk #0, Partition #0""</Property>
  </Instance>
  <Instance class='Win32_LogicalDiskToPartition'>
    <Property name='Antecedent'>\\PC-7\root\cimv2:Win32_DiskPartition.DeviceID=""Disk #0, Partition #0""</Property>
    <Property name='Dependent'>\\PC-7\root\cimv2:Win32_LogicalDisk.DeviceID=""C:""</Property>
  </Instance>
  <Instance class='Win32_LogicalDisk'><Property name='DeviceID'>C:</Property><Property name='FreeSpace' type='uint64'>3221225472</Property></Instance>
  <Instance class='Win32_LogicalDisk'><Property name='DeviceID'>D:</Property><Property name='FreeSpace' type='uint64'>1048576</Property></Instance>
  <Instance class='Win32_OperatingSystem'><Property name='Name'>Windows 10</Property><Property name='OSType' type='uint16'>18</Property></Instance>
  <Namespace path='root\SecurityCenter2'>
    <Instance class='AntivirusProduct'><Property name='displayName'>Guard AV</Property><Property name='productState' type='uint32'>266240</Property></Instance>
  </Namespace>
</Wmi>";

        private const string FirewallKey = @"SYSTEM\CurrentControlSet\Services\SharedAccess\Parameters\FirewallPolicy";
        private const string ProductsKey = @"Software\Microsoft\Windows\CurrentVersion\Installer\UserData\S-1-5-18\Products";
        private readonly string _dataFile = Path.GetTempFileName();
        private const string UninstallKey = @"Software\Microsoft\Windows\CurrentVersion\Uninstall";
        private readonly string _productKey = ProductsKey + @"\InvTest" + Guid.NewGuid().ToString("N");
        private readonly string _uninstallKey = UninstallKey + @"\InvTest" + Guid.NewGuid().ToString("N");
        private readonly List<string> _createdKeys = new List<string>();

        public InventoryTests()
        {
            File.WriteAllText(_dataFile, WmiData.Replace('\'', '"'));
            Environment.SetEnvironmentVariable("WMI_DATA_FILE", _dataFile);
            foreach (string profile in new[] { "StandardProfile", "DomainProfile", "PublicProfile" })
            {
                if (Registry.LocalMachine.OpenSubKey(FirewallKey + "\\" + profile) != null) continue;
                _createdKeys.Add(FirewallKey + "\\" + profile);
                using (var key = Registry.LocalMachine.CreateSubKey(FirewallKey + "\\" + profile)) key.SetValue("EnableFirewall", 0);
            }
            using (var key = Registry.LocalMachine.CreateSubKey(_productKey + @"\InstallProperties"))
            {
                key.SetValue("DisplayName", "Geometry Lab");
                key.SetValue("Publisher", "EduSoft");
                key.SetValue("DisplayVersion", "2.1");
                key.SetValue("InstallDate", "20240102");
            }
            Registry.LocalMachine.CreateSubKey(_uninstallKey).Close();
            InventoryManager.Instance.InvList.Clear();
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("WMI_DATA_FILE", null);
            File.Delete(_dataFile);
            Registry.LocalMachine.DeleteSubKeyTree(_productKey, false);
            Registry.LocalMachine.DeleteSubKeyTree(_uninstallKey, false);
            foreach (string key in _createdKeys)
                Registry.LocalMachine.DeleteSubKeyTree(key, false);
            InventoryManager.Instance.InvList.Clear();
        }

        private static string Text(XmlDocument doc, string xpath)
        {
            return doc.SelectSingleNode(xpath)?.InnerText;
        }

        [Fact]
        public void GenerateLocal_WritesHardwareAndSoftwareFromWmiAndRegistry()
        {
            XmlDocument doc = InventoryManager.Instance.GenerateLocal();

            Assert.Equal(Environment.MachineName, Text(doc, "/Root/Metadata/PCName"));
            Assert.Equal("SN-42", Text(doc, "/Root/HARDWARE/ITEM[@name='BASEBOARD']/SerialNumber"));
            Assert.Equal(new[] { "FAN 1", "FAN 2" }, doc.SelectNodes("/Root/HARDWARE/ITEM[@name='FAN']/ELEMENT/@name").Cast<XmlNode>().Select(n => n.Value));
            Assert.Equal("Off Line", Text(doc, "//ELEMENT[@name='FAN 2']/Availability"));
            Assert.Equal("True", Text(doc, "//ITEM[@name='BIOS']/PCISUPPORT"));
            Assert.Equal("False", Text(doc, "//ITEM[@name='BIOS']/ISASUPPORT"));
            Assert.Equal("15/03/2019 00:00:00", Text(doc, "//ITEM[@name='BIOS']/RELEASEDATE"));
            Assert.Equal("3072", Text(doc, "//ITEM[@name='DISKDRIVE']/FREESPACE"));
            XmlNode cs = doc.SelectSingleNode("/Root/SOFTWARE/ITEM[@name='COMPUTERSYSTEM']");
            Assert.Equal("Member Workstation", Text(doc, "//ITEM[@name='COMPUTERSYSTEM']/DomainRole"));
            Assert.Equal(@"SCHOOL\pupil", cs.SelectSingleNode("LoggedInUsers/LoggedInUsers_1").InnerText);
            Assert.Equal(@"PC-7\teacher", cs.SelectSingleNode("AdminUsers/AdminUsers_1").InnerText);
            Assert.Equal("Wired", cs.SelectSingleNode("ConnectedNetworkAdapters/ConnectedNetworkAdapters_1/Name").InnerText);
            Assert.Null(cs.SelectSingleNode("ConnectedNetworkAdapters/ConnectedNetworkAdapters_2"));
            Assert.Equal("Guard AV", Text(doc, "//ITEM[@name='OS']/AntiViruses/AntiVirus_1/Name"));
            Assert.Equal("Enabled", Text(doc, "//ITEM[@name='OS']/AntiViruses/AntiVirus_1/Status"));
            Assert.Equal("Disabled", Text(doc, "//ITEM[@name='OS']/FirewallStatus"));
            Assert.Equal("2024/01/02", doc.SelectNodes("/Root/SOFTWARE//*[NAME='Geometry Lab']/INSTALLDATE").Cast<XmlNode>().Single().InnerText);
        }

        [Fact]
        public void GenerateLocal_ListsAnUninstallEntryWhoseVersionIsANumber()
        {
            using (var key = Registry.LocalMachine.OpenSubKey(_uninstallKey, true))
            {
                key.SetValue("DisplayName", "Paint Studio");
                key.SetValue("Version", 33619968);
            }

            XmlDocument doc = InventoryManager.Instance.GenerateLocal();

            Assert.Equal("33619968", Text(doc, "/Root/SOFTWARE//*[NAME='Paint Studio']/VERSION"));
            Assert.Equal("2.1", Text(doc, "/Root/SOFTWARE//*[NAME='Geometry Lab']/VERSION"));
        }

        [Fact]
        public void DecodeInventoriesFromXml_ParsesGeneratedXmlForLookups()
        {
            string xml = InventoryManager.Instance.GenerateLocal().OuterXml;

            InventoryManager.Instance.PopulateFromXMLString(xml.Replace(Environment.MachineName, "PC-A") + xml.Replace(Environment.MachineName, "PC-B"));

            Assert.Null(InventoryManager.Instance.GetInventory("PC-B", "other key"));
            InventoryDllTest.Inventory inv = InventoryManager.Instance.GetInventory("PC-B", "FenviRen");
            Assert.Equal("PC-B", inv.PCName);
            Assert.Equal("SN-42", inv.BaseBoard.Single().SerialNumber);
            Assert.Equal("Contoso", inv.BaseBoard.Single().Manufacturer);
            Assert.Equal("True", ((InventoryInfo_BIOS)inv.GetInventoryInfo(EInventoryItem_WMIClass.BIOS, "BIOS 1.0")).ACPISupport);
            Assert.Equal("Off Line", ((InventoryInfo_Fan)inv.GetInventoryInfo(EInventoryItem_WMIClass.FAN, "Fan B")).Availability);
            Assert.Null(inv.GetInventoryInfo(EInventoryItem_WMIClass.FAN, "Fan C"));
            Assert.Equal("EduSoft", inv.Product.Single(p => p.Name == "Geometry Lab").Vendor);
        }

        [Fact]
        public void QueryManager_FindsMatchesAndAvoidsAcrossInventories()
        {
            string Root(string pc, string maker) =>
                "<Root><Metadata><PCName>" + pc + "</PCName></Metadata><HARDWARE><ITEM name=\"BASEBOARD\"><Manufacturer>" + maker
                + "</Manufacturer></ITEM></HARDWARE><SOFTWARE /></Root>";
            InventoryManager.Instance.PopulateFromXMLString(Root("PC-1", "Contoso") + Root("PC-2", "Contoso Ltd") + Root("PC-3", "Contoso"));
            var qm = new QueryManager();

            qm.Add(EQueryType.QueryType_FINDALL, "BASEBOARD", "MANUFACTURER", null);
            qm.Add(EQueryType.QueryType_MATCHEXACT, "BASEBOARD", "MANUFACTURER", "CONTOSO");
            qm.Add(EQueryType.QueryType_MATCHSEQ, "BASEBOARD", "MANUFACTURER", "ltd");
            qm.Add(EQueryType.QueryType_AVOIDEXACT, "BASEBOARD", "MANUFACTURER", "contoso");
            qm.Add(EQueryType.QueryType_AVOIDSEQ, "BASEBOARD", "MANUFACTURER", "ltd");

            string Show(QueryResult r) => string.Join(";", r.SingleResults.Select(s => s.ReturnedString + "=" + string.Join(",", s.PCNames)));
            Assert.Equal(new[]
            {
                "Contoso=PC-1,PC-3;Contoso Ltd=PC-2",
                "Contoso=PC-1,PC-3",
                "Contoso Ltd=PC-2",
                "Contoso Ltd=PC-2",
                "Contoso=PC-1,PC-3",
            }, qm.QueryResultsList.Select(Show));
        }
    }
}
