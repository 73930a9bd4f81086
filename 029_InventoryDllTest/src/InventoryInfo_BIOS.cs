using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Management;

namespace InventoryDllTest
{
    public class InventoryInfo_BIOS : InventoryInfo_Base
    {
        public string IDCode { get { return Get(EInventoryItem_BIOS.IDCODE); } }
        public string Manufacturer { get { return Get(EInventoryItem_BIOS.MANUFACTURER); } }
        public string Name { get { return Get(EInventoryItem_BIOS.NAME); } }
        public string PasswordSet { get { return Get(EInventoryItem_BIOS.PASSWORDSET); } }
        public string ReleaseDate { get { return Get(EInventoryItem_BIOS.RELEASEDATE); } }
        public string Status { get { return Get(EInventoryItem_BIOS.STATUS); } }
        public string Version { get { return Get(EInventoryItem_BIOS.VERSION); } }
        public string ISASupport { get { return Get(EInventoryItem_BIOS.ISASUPPORT); } }
        public string MCASupport { get { return Get(EInventoryItem_BIOS.MCASUPPORT); } }
        public string EISASupport { get { return Get(EInventoryItem_BIOS.EISASUPPORT); } }
        public string PCISupport { get { return Get(EInventoryItem_BIOS.PCISUPPORT); } }
        public string PCMCIASupport { get { return Get(EInventoryItem_BIOS.PCMCIASUPPORT); } }
        public string PNPSupport { get { return Get(EInventoryItem_BIOS.PNPSUPPORT); } }
        public string APMSupport { get { return Get(EInventoryItem_BIOS.APMSUPPORT); } }
        public string Upgradable { get { return Get(EInventoryItem_BIOS.UPGRADABLE); } }
        public string ShadowingAllowed { get { return Get(EInventoryItem_BIOS.SHADOWING); } }
        public string VLVESASupport { get { return Get(EInventoryItem_BIOS.VLVESASUPPORT); } }
        public string ESCDSupport { get { return Get(EInventoryItem_BIOS.ESCDSUPPORT); } }
        public string CDBootSupport { get { return Get(EInventoryItem_BIOS.CDBOOTSUPPORT); } }
        public string SelectableBootSupport { get { return Get(EInventoryItem_BIOS.SELECTABLEBOOTSUPPORT); } }
        public string IsROMSocketed { get { return Get(EInventoryItem_BIOS.ISROMSOCKETED); } }
        public string PCMCIABootSupport { get { return Get(EInventoryItem_BIOS.PCMCIABOOTSUPPORT); } }
        public string EDDSpecSupport { get { return Get(EInventoryItem_BIOS.EDDSPECSUPPORT); } }
        public string FloppyNECSupport { get { return Get(EInventoryItem_BIOS.FLOPPYNECSUPPORT); } }
        public string FloppyToshibaSupport { get { return Get(EInventoryItem_BIOS.FLOPPYTOSHIBASUPPORT); } }
        public string Floppy360kSupport { get { return Get(EInventoryItem_BIOS.FLOPPY360KSUPPORT); } }
        public string Floppy1200kSupport { get { return Get(EInventoryItem_BIOS.FLOPPY1200KSUPPORT); } }
        public string Floppy720kSupport { get { return Get(EInventoryItem_BIOS.FLOPPY720KSUPPORT); } }
        public string Floppy2880kSupport { get { return Get(EInventoryItem_BIOS.FLOPPY2880KSUPPORT); } }
        public string PrintScreenSupport { get { return Get(EInventoryItem_BIOS.PRINTSCREEN); } }
        public string KeyboardSupport { get { return Get(EInventoryItem_BIOS.KEYBOARDSUPPORT); } }
        public string SerialSupport { get { return Get(EInventoryItem_BIOS.SERIALSUPPORT); } }
        public string PrinterSupport { get { return Get(EInventoryItem_BIOS.PRINTERSUPPORT); } }
        public string CGAVideoSupport { get { return Get(EInventoryItem_BIOS.CGAVIDEOSUPPORT); } }
        public string NECPC98 { get { return Get(EInventoryItem_BIOS.NECPC98); } }
        public string ACPISupport { get { return Get(EInventoryItem_BIOS.ACPISUPPORT); } }
        public string USBLegacySupport { get { return Get(EInventoryItem_BIOS.USBLEGACYSUPPORT); } }
        public string AGPSupport { get { return Get(EInventoryItem_BIOS.AGPSUPPORT); } }
        public string I20BootSupport { get { return Get(EInventoryItem_BIOS.I20BOOTSUPPORT); } }
        public string LS120BootSupport { get { return Get(EInventoryItem_BIOS.LS120BOOTSUPPORT); } }
        public string ATAPIZipDriveBootSupport { get { return Get(EInventoryItem_BIOS.ATAPIZIPDRIVEBOOTSUPPORT); } }
        public string IEEE1394BootSupport { get { return Get(EInventoryItem_BIOS.IEEE1394BOOTSUPPORT); } }
        public string SmartBatterySupport { get { return Get(EInventoryItem_BIOS.SMARTBATTERYSUPPORT); } }

        /// <summary>
        /// Win32_BIOS.BIOSCharacteristics codes run from 4 (ISA is supported) to 39 (Smart Battery supported)
        /// in the order of the items ISASUPPORT .. SMARTBATTERYSUPPORT.
        /// </summary>
        private const int CharacteristicCodeOffset = (int)EInventoryItem_BIOS.ISASUPPORT - 4;

        private readonly Dictionary<EInventoryItem_BIOS, string> _values = new Dictionary<EInventoryItem_BIOS, string>();

        private string Get(EInventoryItem_BIOS item)
        {
            string value;
            return _values.TryGetValue(item, out value) ? value : "";
        }

        public InventoryInfo_BIOS() { }
        ~InventoryInfo_BIOS() { }
        /// <summary>
        /// Sets the property matching the given element name to the given value
        /// </summary>
        public override void SetSingleInfo(string s, string val)
        {
            s = s.ToUpper();
            foreach (EInventoryItem_BIOS item in Enum.GetValues(typeof(EInventoryItem_BIOS)))
            {
                if (item != EInventoryItem_BIOS.NONE && s == item.ToString())
                    _values[item] = val;
            }
        }
        /// <summary>
        /// Collects the BIOS, its characteristics and whether a power-on password is set
        /// </summary>
        public override XmlDocument CollectInfo()
        {
            string passwordSet = null;
            foreach (ManagementBaseObject cs in new ManagementObjectSearcher(_OMS, new ObjectQuery("select PowerOnPasswordStatus from Win32_ComputerSystem")).Get())
            {
                if (cs["PowerOnPasswordStatus"] != null)
                    passwordSet = ((ushort)cs["PowerOnPasswordStatus"] == 1).ToString();
            }
            ManagementObjectSearcher s = new ManagementObjectSearcher(_OMS, new ObjectQuery("select * from Win32_BIOS"));
            return InventoryItemXml.Build(s.Get(), EInventoryItem_WMIClass.BIOS, (doc, node, mo) =>
            {
                InventoryItemXml.AddText(doc, node, EInventoryItem_BIOS.IDCODE.ToString(), mo["IdentificationCode"]);
                InventoryItemXml.AddText(doc, node, EInventoryItem_BIOS.MANUFACTURER.ToString(), mo["Manufacturer"]);
                InventoryItemXml.AddText(doc, node, EInventoryItem_BIOS.NAME.ToString(), mo["Name"]);
                InventoryItemXml.AddText(doc, node, EInventoryItem_BIOS.PASSWORDSET.ToString(), passwordSet);
                if (mo["ReleaseDate"] != null)
                    InventoryItemXml.AddText(doc, node, EInventoryItem_BIOS.RELEASEDATE.ToString(), WMICodeTranslator.TranslateDate(mo["ReleaseDate"].ToString()));
                InventoryItemXml.AddText(doc, node, EInventoryItem_BIOS.STATUS.ToString(), mo["Status"]);
                InventoryItemXml.AddText(doc, node, EInventoryItem_BIOS.VERSION.ToString(), mo["Version"]);
                ushort[] characteristics = mo["BIOSCharacteristics"] as ushort[] ?? new ushort[0];
                for (EInventoryItem_BIOS item = EInventoryItem_BIOS.ISASUPPORT; item <= EInventoryItem_BIOS.SMARTBATTERYSUPPORT; item++)
                    InventoryItemXml.AddText(doc, node, item.ToString(), characteristics.Contains((ushort)(item - CharacteristicCodeOffset)).ToString());
            });
        }
    }
}
