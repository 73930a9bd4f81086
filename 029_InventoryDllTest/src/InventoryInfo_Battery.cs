using System;
using System.Collections.Generic;
using System.Xml;
using System.Management;

namespace InventoryDllTest
{
    public class InventoryInfo_Battery : InventoryInfo_Base
    {
        public string Availability { get { return Get(EInventoryItem_BATTERY.AVAILABILITY); } }
        public string BatteryRechargeTime { get { return Get(EInventoryItem_BATTERY.RECHARGETIME); } }
        public string BatteryStatus { get { return Get(EInventoryItem_BATTERY.STATUS); } }
        public string Chemistry { get { return Get(EInventoryItem_BATTERY.CHEMISTRY); } }
        public string DesignCapacity { get { return Get(EInventoryItem_BATTERY.DESIGNCAPACITY); } }
        public string DesignVoltage { get { return Get(EInventoryItem_BATTERY.DESIGNVOLTAGE); } }
        public string DeviceID { get { return Get(EInventoryItem_BATTERY.DEVICEID); } }
        public string EstimatedChargeRemaining { get { return Get(EInventoryItem_BATTERY.ESTIMATEDCHARGEREMAINING); } }
        public string EstimatedRunTime { get { return Get(EInventoryItem_BATTERY.ESTIMATEDRUNTIME); } }
        public string ExpectedBatteryLife { get { return Get(EInventoryItem_BATTERY.EXPECTEDBATTERYLIFE); } }
        public string ExpectedLife { get { return Get(EInventoryItem_BATTERY.EXPECTEDLIFE); } }
        public string FullChargeCapacity { get { return Get(EInventoryItem_BATTERY.FULLCHARGECAPACITY); } }
        public string MaxRechargeTime { get { return Get(EInventoryItem_BATTERY.MAXRECHARGETIME); } }
        public string Name { get { return Get(EInventoryItem_BATTERY.NAME); } }
        public string TimeOnBattery { get { return Get(EInventoryItem_BATTERY.TIMEONBATTERY); } }
        public string TimeToFullCharge { get { return Get(EInventoryItem_BATTERY.TIMETOFULLCHARGE); } }

        /// <summary>Win32_Battery property written under each item name (translated ones apart)</summary>
        private static readonly Dictionary<EInventoryItem_BATTERY, string> WmiProperties = new Dictionary<EInventoryItem_BATTERY, string>
        {
            { EInventoryItem_BATTERY.RECHARGETIME, "BatteryRechargeTime" },
            { EInventoryItem_BATTERY.DESIGNCAPACITY, "DesignCapacity" },
            { EInventoryItem_BATTERY.DESIGNVOLTAGE, "DesignVoltage" },
            { EInventoryItem_BATTERY.DEVICEID, "DeviceID" },
            { EInventoryItem_BATTERY.ESTIMATEDCHARGEREMAINING, "EstimatedChargeRemaining" },
            { EInventoryItem_BATTERY.ESTIMATEDRUNTIME, "EstimatedRunTime" },
            { EInventoryItem_BATTERY.EXPECTEDBATTERYLIFE, "ExpectedBatteryLife" },
            { EInventoryItem_BATTERY.EXPECTEDLIFE, "ExpectedLife" },
            { EInventoryItem_BATTERY.FULLCHARGECAPACITY, "FullChargeCapacity" },
            { EInventoryItem_BATTERY.MAXRECHARGETIME, "MaxRechargeTime" },
            { EInventoryItem_BATTERY.NAME, "Name" },
            { EInventoryItem_BATTERY.TIMEONBATTERY, "TimeOnBattery" },
            { EInventoryItem_BATTERY.TIMETOFULLCHARGE, "TimeToFullCharge" }
        };

        private readonly Dictionary<EInventoryItem_BATTERY, string> _values = new Dictionary<EInventoryItem_BATTERY, string>();

        private string Get(EInventoryItem_BATTERY item)
        {
            string value;
            return _values.TryGetValue(item, out value) ? value : "";
        }

        public InventoryInfo_Battery() { }
        ~InventoryInfo_Battery() { }
        /// <summary>
        /// Sets the property matching the given element name to the given value
        /// </summary>
        public override void SetSingleInfo(string s, string val)
        {
            s = s.ToUpper();
            foreach (EInventoryItem_BATTERY item in Enum.GetValues(typeof(EInventoryItem_BATTERY)))
            {
                if (item != EInventoryItem_BATTERY.NONE && s == item.ToString())
                    _values[item] = val;
            }
        }
        /// <summary>
        /// Collects the batteries
        /// </summary>
        public override XmlDocument CollectInfo()
        {
            ManagementObjectSearcher s = new ManagementObjectSearcher(_OMS, new ObjectQuery("select * from Win32_Battery"));
            return InventoryItemXml.Build(s.Get(), EInventoryItem_WMIClass.BATTERY, (doc, node, mo) =>
            {
                if (mo["Availability"] != null)
                    InventoryItemXml.AddText(doc, node, "Availability", WMICodeTranslator.TranslateAvailability((ushort)mo["Availability"]));
                if (mo["BatteryStatus"] != null)
                    InventoryItemXml.AddText(doc, node, EInventoryItem_BATTERY.STATUS.ToString(), WMICodeTranslator.TranslateBatteryStatus((ushort)mo["BatteryStatus"]));
                if (mo["Chemistry"] != null)
                    InventoryItemXml.AddText(doc, node, EInventoryItem_BATTERY.CHEMISTRY.ToString(), WMICodeTranslator.TranslateBatteryChemistry((ushort)mo["Chemistry"]));
                foreach (KeyValuePair<EInventoryItem_BATTERY, string> p in WmiProperties)
                    InventoryItemXml.AddText(doc, node, p.Key.ToString(), mo[p.Value]);
            });
        }
    }
}
