using System;
using System.Xml;
using System.Management;

namespace InventoryDllTest
{
    public class InventoryInfo_IEEE1394Controller : InventoryInfo_Base
    {
        public string Availability
        {
            get { return _strAvailability; }
        }
        public string DeviceID
        {
            get { return _strDevID; }
        }
        public string Manufacturer
        {
            get { return _strMan; }
        }
        public string Name
        {
            get { return _strName; }
        }
        public string Status
        {
            get { return _strStatus; }
        }
        private string _strAvailability = "";
        private string _strDevID = "";
        private string _strMan = "";
        private string _strName = "";
        private string _strStatus = "";
        public InventoryInfo_IEEE1394Controller() { }
        ~InventoryInfo_IEEE1394Controller() { }
        /// <summary>
        /// Sets the property matching the given element name to the given value
        /// </summary>
        public override void SetSingleInfo(string s, string val)
        {
            s = s.ToUpper();
            if (s == EInventoryItem_IEEE1394CONTROLLER.AVAILABILITY.ToString()) _strAvailability = val;
            if (s == EInventoryItem_IEEE1394CONTROLLER.DEVICEID.ToString()) _strDevID = val;
            if (s == EInventoryItem_IEEE1394CONTROLLER.MANUFACTURER.ToString()) _strMan = val;
            if (s == EInventoryItem_IEEE1394CONTROLLER.NAME.ToString()) _strName = val;
            if (s == EInventoryItem_IEEE1394CONTROLLER.STATUS.ToString()) _strStatus = val;
        }
        /// <summary>
        /// Collects the IEEE 1394 (FireWire) controllers
        /// </summary>
        public override XmlDocument CollectInfo()
        {
            ManagementObjectSearcher s = new ManagementObjectSearcher(_OMS, new ObjectQuery("select * from Win32_1394Controller"));
            return InventoryItemXml.Build(s.Get(), EInventoryItem_WMIClass.IEEE1394CONTROLLER, (doc, node, mo) =>
            {
                if (mo["Availability"] != null)
                    InventoryItemXml.AddText(doc, node, "Availability", WMICodeTranslator.TranslateAvailability((ushort)mo["Availability"]));
                InventoryItemXml.AddText(doc, node, "DeviceID", mo["DeviceID"]);
                InventoryItemXml.AddText(doc, node, "Manufacturer", mo["Manufacturer"]);
                InventoryItemXml.AddText(doc, node, "Name", mo["Name"]);
                InventoryItemXml.AddText(doc, node, "Status", mo["Status"]);
            });
        }
    }
}
