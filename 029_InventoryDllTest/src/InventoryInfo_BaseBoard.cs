using System;
using System.Xml;
using System.Management;

namespace InventoryDllTest
{
    public class InventoryInfo_BaseBoard : InventoryInfo_Base
    {
        public string IsMotherboard
        {
            get { return _strHostingBoard; }
        }
        public string Manufacturer
        {
            get { return _strMan; }
        }
        public string Model
        {
            get { return _strModel; }
        }
        public string Name
        {
            get { return _strName; }
        }
        public string Product
        {
            get { return _strProduct; }
        }
        public string RequiresDaughterboard
        {
            get { return _strReqDaughter; }
        }
        public string SerialNumber
        {
            get { return _strSerial; }
        }
        public string Status
        {
            get { return _strStatus; }
        }
        public string Version
        {
            get { return _strVersion; }
        }
        private string _strHostingBoard = "";
        private string _strMan = "";
        private string _strModel = "";
        private string _strName = "";
        private string _strProduct = "";
        private string _strReqDaughter = "";
        private string _strSerial = "";
        private string _strStatus = "";
        private string _strVersion = "";
        public InventoryInfo_BaseBoard() { }
        ~InventoryInfo_BaseBoard() { }
        /// <summary>
        /// Sets the property matching the given element name to the given value
        /// </summary>
        public override void SetSingleInfo(string s, string val)
        {
            s = s.ToUpper();
            if (s == EInventoryItem_BASEBOARD.HOSTINGBOARD.ToString()) _strHostingBoard = val;
            if (s == EInventoryItem_BASEBOARD.MANUFACTURER.ToString()) _strMan = val;
            if (s == EInventoryItem_BASEBOARD.MODEL.ToString()) _strModel = val;
            if (s == EInventoryItem_BASEBOARD.NAME.ToString()) _strName = val;
            if (s == EInventoryItem_BASEBOARD.PRODUCT.ToString()) _strProduct = val;
            if (s == EInventoryItem_BASEBOARD.REQUIRESDAUGHTERBOARD.ToString()) _strReqDaughter = val;
            if (s == EInventoryItem_BASEBOARD.SERIALNUMBER.ToString()) _strSerial = val;
            if (s == EInventoryItem_BASEBOARD.STATUS.ToString()) _strStatus = val;
            if (s == EInventoryItem_BASEBOARD.VERSION.ToString()) _strVersion = val;
        }
        /// <summary>
        /// Collects the base boards (motherboards)
        /// </summary>
        public override XmlDocument CollectInfo()
        {
            ManagementObjectSearcher s = new ManagementObjectSearcher(_OMS, new ObjectQuery("select * from Win32_BaseBoard"));
            return InventoryItemXml.Build(s.Get(), EInventoryItem_WMIClass.BASEBOARD, (doc, node, mo) =>
            {
                foreach (string property in new[] { "HostingBoard", "Manufacturer", "Model", "Name", "Product", "RequiresDaughterBoard", "SerialNumber", "Status", "Version" })
                    InventoryItemXml.AddText(doc, node, property, mo[property]);
            });
        }
    }
}
