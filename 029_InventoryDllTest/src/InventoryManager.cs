using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.XPath;

namespace InventoryDllTest
{
    public class InventoryManager
    {
        private static InventoryManager instance = null;
        private static readonly object padlock = new object();

        private List<Inventory> _invList;
        public List<Inventory> InvList { get { return _invList; } }

        private InventoryManager()
        {
            _invList = new List<Inventory>();
        }

        /// <summary>
        /// Return the whole instance of the inventory manager
        /// Creates a new one if instance is null
        /// </summary>
        public static InventoryManager Instance
        {
            get
            {
                lock (padlock)
                {
                    if (instance == null)
                    {
                        instance = new InventoryManager();
                    }
                    return instance;
                }
            }
        }

        /// <summary>
        /// Returns the Inventory from the InventoryManager list for the given PCName
        /// </summary>
        /// <param name="strPCName">PC name for which we search the inventory</param>
        /// <param name="accessKey">Access key; nothing is returned unless it matches the expected value</param>
        /// <returns></returns>
        public Inventory GetInventory(string strPCName, string accessKey)
        {
            if (accessKey != "FenviRen") return null;
            foreach (Inventory inv in _invList)
            {
                if (inv.PCName == strPCName)
                {
                    return inv;
                }
            }
            return null;
        }
        /// <summary>
        /// Generates a local inventory and returns it as an xml doc
        /// </summary>
        /// <returns></returns>
        public XmlDocument GenerateLocal()
        {
            Inventory inv = new Inventory();
            return inv.GenerateLocalInventory();
        }

        /// <summary>
        /// Populates the inventory list from a (set of) XML string(s)
        /// The set of hardware/software entries must be enveloped in Root elements
        /// </summary>
        /// <param name="strXML"></param>
        public void PopulateFromXMLString(string strXML)
        {
            _invList.AddRange(DecodeInventoriesFromXml(strXML));
        }

        /// <summary>
        /// Decode an xml doc with one or several hardware(s)/software(s) entries .
        /// Each entry is first added to a generic Inventory object
        /// than each Inventory is added to the list that is returned.
        /// </summary>
        /// <param name="xml"></param>
        /// <returns></returns>
        public static IEnumerable<Inventory> DecodeInventoriesFromXml(string xml)
        {
            List<Inventory> invList = new List<Inventory>();
            string[] delimit = { "<Root>", "</Root>" };
            string[] strByRoot = xml.Split(delimit, StringSplitOptions.None);
            int iRoots = strByRoot.GetLength(0) / 2;
            for (int i = 1; i <= iRoots; ++i)
            { 
                Inventory inv = new Inventory();
                int indexOfElement = i * 2 - 1;
                string stringRoot = strByRoot[indexOfElement];
                stringRoot = "<Root>" + stringRoot + "</Root>";
                XPathNavigator nav = XMLHelper.StringToXMLDoc(stringRoot).CreateNavigator();

                nav.MoveToRoot();
                nav.MoveToFirstChild(); nav.MoveToFirstChild(); //move to first main element, could be Hardware, Software or other such as Metadata
                do
                {
                    if (nav.Name == "Metadata") //follow through for metadata. Hardware info is below
                    {
                        nav.MoveToFirstChild();
                        do
                        {
                            if (nav.Name == "PCName") { inv.PCName = nav.Value; }
                            if (nav.Name == "Date") { inv.Date = nav.Value; }
                            if (nav.Name == "Time") { inv.Time = nav.Value; }
                        }
                        while (nav.MoveToNext());
                        nav.MoveToParent(); //get back up no matter what for the lower loop to begin properly            
                    }
                    if (nav.Name != EInventoryItem_Main.HARDWARE.ToString() && nav.Name != EInventoryItem_Main.SOFTWARE.ToString()) continue; //necessary to end properly for do-while loop handling lower element named move
                    nav.MoveToFirstChild(); //possible screw up here (if no hw info is present!)
                    do //loop lower elements named move, stops at the last element. Don't touch this ever...
                    {
                        if (nav.Name == EInventoryItem_Main.ITEM.ToString()) //here we go
                        {
                            //1-2 step to create the new InventoryInfo class
                            XPathNavigator navName = nav.Clone();
                            navName.MoveToFirstAttribute(); //the name attribute for the whatever item this is
                            //test if it's a collection element; will return true if there are more than 1 element child with the name "item"
                            XPathNavigator elementTest = nav.Clone(); //cloned; the test is destructive so it needs to be derived.
                            elementTest.MoveToFirstChild(); //test if it's a collection element; will return true if there is 1 element named child
                            if (elementTest.Name == EInventoryItem_Main.ELEMENT.ToString())
                            { 
                                do //test for member collection
                                {
                                    elementTest.MoveToFirstChild();
                                    InventoryInfo_Base invInfo = CreateInventoryInfoClass(navName.Value);
                                    do //test for composed static properties
                                    {
                                        XPathNavigator tmp = elementTest.Clone();
                                        if (tmp.MoveToFirstChild())
                                        {
                                            do
                                            {
                                                invInfo.SetSingleInfo(elementTest.Name, tmp.Value);
                                            }
                                            while (tmp.MoveToNext());
                                        }                                
                                    }
                                    while (elementTest.MoveToNext());
                                    elementTest.MoveToParent();         //undo composed prop; go to collection parent
                                    AddInventoryInfoToInventory(navName.Value, inv, invInfo);
                                }
                                while (elementTest.MoveToNext());       //undo test for member collection; here ends the collection branch
                            }
                            else                                        //here begins the element clone branch
                            {
                                nav.MoveToFirstChild();                 //part move to first item of composed item
                                InventoryInfo_Base invInfo = CreateInventoryInfoClass(navName.Value);  //step2 class creation
                                do
                                {
                                    XPathNavigator tmp = nav.Clone();
                                    if (tmp.MoveToFirstChild())
                                    {
                                        do
                                        {
                                            invInfo.SetSingleInfo(nav.Name, tmp.Value); //part: set info for composed item
                                        }
                                        while (tmp.MoveToNext());
                                    }
                                }
                                while (nav.MoveToNext());               //part move to next item in composed item
                                nav.MoveToParent();                     //part return to upper composed element
                                AddInventoryInfoToInventory(navName.Value, inv, invInfo); //step3
                            }                            
                        }                       
                    }
                    while (nav.MoveToNext());    //undo element named "move to first"
                    nav.MoveToParent();         //undo element(!) "item" named moving
                }
                while (nav.MoveToNext());       //undo element(!) "Metadata" or WMI class named moving (first nav)
                invList.Add(inv);               //adds the inv to the list
            }
            return invList;
        }

        /// <summary>
        /// Factory creating an InventoryInfo_ WMIClassWhatever class from a string holder
        /// static.
        /// </summary>
        /// <param name="s"></param>
        /// <returns></returns>
        private static InventoryInfo_Base CreateInventoryInfoClass(string s)
        {
            EInventoryItem_WMIClass key = (EInventoryItem_WMIClass)Enum.Parse(typeof(EInventoryItem_WMIClass), s);
            switch (key)
            {
                case EInventoryItem_WMIClass.BASEBOARD:
                    return new InventoryInfo_BaseBoard();
                case EInventoryItem_WMIClass.BATTERY:
                    return new InventoryInfo_Battery();
                case EInventoryItem_WMIClass.BIOS:
                    return new InventoryInfo_BIOS();
                case EInventoryItem_WMIClass.CDROM:
                    return new InventoryInfo_CDROM();
                case EInventoryItem_WMIClass.COMPUTERSYSTEM:
                    return new InventoryInfo_ComputerSystem();
                case EInventoryItem_WMIClass.DISKDRIVE:
                    return new InventoryInfo_DiskDrive();
                case EInventoryItem_WMIClass.DISPLAY: // Exotic
                    return new InventoryInfo_Display();
                case EInventoryItem_WMIClass.FAN: // Exotic
                    return new InventoryInfo_Fan();
                case EInventoryItem_WMIClass.HEATPIPE: // Exotic
                    return new InventoryInfo_HeatPipe();
                case EInventoryItem_WMIClass.IDECONTROLLER:
                    return new InventoryInfo_IdeController();
                case EInventoryItem_WMIClass.IEEE1394CONTROLLER: // Exotic
                    return new InventoryInfo_IEEE1394Controller();
                case EInventoryItem_WMIClass.IRDEVICE: // Exotic
                    return new InventoryInfo_IrDevice();
                case EInventoryItem_WMIClass.KEYBOARD:
                    return new InventoryInfo_Keyboard();
                case EInventoryItem_WMIClass.MEMORY:
                    return new InventoryInfo_Memory();
                case EInventoryItem_WMIClass.NETWORKADAPTER:
                    return new InventoryInfo_NetworkAdapter();
                case EInventoryItem_WMIClass.OS:
                    return new InventoryInfo_OS();
                case EInventoryItem_WMIClass.PARALLELPORT:
                    return new InventoryInfo_ParallelPort();
                case EInventoryItem_WMIClass.PCMCIA:
                    return new InventoryInfo_PcmciaController();
                case EInventoryItem_WMIClass.POINTINGDEVICE:
                    return new InventoryInfo_PointingDevice();
                case EInventoryItem_WMIClass.PORTABLEBATTERY: // Exotic
                    return new InventoryInfo_PortableBattery();
                case EInventoryItem_WMIClass.PORTCONNECTOR: // Exotic
                    return new InventoryInfo_PortConnector();
                case EInventoryItem_WMIClass.POTSMODEM:
                    return new InventoryInfo_POTSModem();
                case EInventoryItem_WMIClass.PRINTER:
                    return new InventoryInfo_Printer();
                case EInventoryItem_WMIClass.PROCESSOR:
                    return new InventoryInfo_Processor();
                case EInventoryItem_WMIClass.PRODUCT:
                    return new InventoryInfo_Product();
                case EInventoryItem_WMIClass.REFRIGERATION: // Exotic
                    return new InventoryInfo_Refrigeration();
                case EInventoryItem_WMIClass.SCSICONTROLLER:
                    return new InventoryInfo_ScsiController();
                case EInventoryItem_WMIClass.SERIALPORT:
                    return new InventoryInfo_SerialPort();
                case EInventoryItem_WMIClass.SOUND:
                    return new InventoryInfo_Sound();
                case EInventoryItem_WMIClass.SYSTEMENCLOSURE:
                    return new InventoryInfo_SystemEnclosure();
                case EInventoryItem_WMIClass.USBCONTROLLER:
                    return new InventoryInfo_UsbController();
                case EInventoryItem_WMIClass.VIDEOADAPTER:
                    return new InventoryInfo_VideoAdapter();
                default:
                    return null;
            }
        }

        /// <summary>
        /// Makes the correct cast from an InventoryInfo_base object to the correct WMIClassWhatever class (alias child class)
        /// Then it is added to the inventory list using a specific method.
        /// The reason for this is that each class is different. All we need is to do the basic casting.
        /// The compiler will take care of the parent properties.
        /// </summary>
        /// <param name="s"></param>
        /// <param name="inv"></param>
        /// <param name="invInfo"></param>
        private static void AddInventoryInfoToInventory(string s, Inventory inv, InventoryInfo_Base invInfo)
        {
            EInventoryItem_WMIClass key = (EInventoryItem_WMIClass)Enum.Parse(typeof(EInventoryItem_WMIClass), s);
            switch (key)
            {
                case EInventoryItem_WMIClass.BASEBOARD:
                    inv.BaseBoard.Add((InventoryInfo_BaseBoard)invInfo);
                    break;
                case EInventoryItem_WMIClass.BATTERY:
                    inv.Battery.Add((InventoryInfo_Battery)invInfo);
                    break;
                case EInventoryItem_WMIClass.BIOS:
                    inv.BIOS.Add((InventoryInfo_BIOS)invInfo);
                    break;
                case EInventoryItem_WMIClass.CDROM:
                    inv.CDROM.Add((InventoryInfo_CDROM)invInfo);
                    break;
                case EInventoryItem_WMIClass.COMPUTERSYSTEM:
                    inv.ComputerSystem.Add((InventoryInfo_ComputerSystem)invInfo);
                    break;
                case EInventoryItem_WMIClass.DISKDRIVE:
                    inv.DiskDrive.Add((InventoryInfo_DiskDrive)invInfo);
                    break;
                case EInventoryItem_WMIClass.DISPLAY:
                    inv.Display.Add((InventoryInfo_Display)invInfo);
                    break;
                case EInventoryItem_WMIClass.FAN:
                    inv.Fan.Add((InventoryInfo_Fan)invInfo);
                    break;
                case EInventoryItem_WMIClass.HEATPIPE:
                    inv.HeatPipe.Add((InventoryInfo_HeatPipe)invInfo);
                    break;
                case EInventoryItem_WMIClass.IDECONTROLLER:
                    inv.IdeController.Add((InventoryInfo_IdeController)invInfo);
                    break;
                case EInventoryItem_WMIClass.IEEE1394CONTROLLER:
                    inv.IEEE1394Controller.Add((InventoryInfo_IEEE1394Controller)invInfo);
                    break;
                case EInventoryItem_WMIClass.IRDEVICE:
                    inv.IrDevice.Add((InventoryInfo_IrDevice)invInfo);
                    break;
                case EInventoryItem_WMIClass.KEYBOARD:
                    inv.Keyboard.Add((InventoryInfo_Keyboard)invInfo);
                    break;
                case EInventoryItem_WMIClass.MEMORY:
                    inv.MemoryBank.Add((InventoryInfo_Memory)invInfo);
                    break;
                case EInventoryItem_WMIClass.NETWORKADAPTER:
                    inv.NetworkAdapter.Add((InventoryInfo_NetworkAdapter)invInfo);
                    break;
                case EInventoryItem_WMIClass.OS:
                    inv.OperatingSystem.Add((InventoryInfo_OS)invInfo);
                    break;
                case EInventoryItem_WMIClass.PARALLELPORT:
                    inv.ParallelPort.Add((InventoryInfo_ParallelPort)invInfo);
                    break;
                case EInventoryItem_WMIClass.PCMCIA:
                    inv.PcmciaController.Add((InventoryInfo_PcmciaController)invInfo);
                    break;
                case EInventoryItem_WMIClass.POINTINGDEVICE:
                    inv.PointingDevice.Add((InventoryInfo_PointingDevice)invInfo);
                    break;
                case EInventoryItem_WMIClass.PORTABLEBATTERY:
                    inv.PortableBattery.Add((InventoryInfo_PortableBattery)invInfo);
                    break;
                case EInventoryItem_WMIClass.PORTCONNECTOR:
                    inv.PortConnector.Add((InventoryInfo_PortConnector)invInfo);
                    break;
                case EInventoryItem_WMIClass.POTSMODEM:
                    inv.POTSModem.Add((InventoryInfo_POTSModem)invInfo);
                    break;
                case EInventoryItem_WMIClass.PRINTER:
                    inv.Printer.Add((InventoryInfo_Printer)invInfo);
                    break;
                case EInventoryItem_WMIClass.PROCESSOR:
                    inv.Processor.Add((InventoryInfo_Processor)invInfo);
                    break;
                case EInventoryItem_WMIClass.PRODUCT:
                    inv.Product.Add((InventoryInfo_Product)invInfo);
                    break;
                case EInventoryItem_WMIClass.REFRIGERATION:
                    inv.Refrigeration.Add((InventoryInfo_Refrigeration)invInfo);
                    break;
                case EInventoryItem_WMIClass.SCSICONTROLLER:
                    inv.ScsiController.Add((InventoryInfo_ScsiController)invInfo);
                    break;
                case EInventoryItem_WMIClass.SERIALPORT:
                    inv.SerialPort.Add((InventoryInfo_SerialPort)invInfo);
                    break;
                case EInventoryItem_WMIClass.SOUND:
                    inv.Sound.Add((InventoryInfo_Sound)invInfo);
                    break;
                case EInventoryItem_WMIClass.SYSTEMENCLOSURE:
                    inv.SystemEnclosure.Add((InventoryInfo_SystemEnclosure)invInfo);
                    break;
                case EInventoryItem_WMIClass.USBCONTROLLER:
                    inv.UsbController.Add((InventoryInfo_UsbController)invInfo);
                    break;
                case EInventoryItem_WMIClass.VIDEOADAPTER:
                    inv.VideoAdapter.Add((InventoryInfo_VideoAdapter)invInfo);
                    break;
            }
        }

    }
}
