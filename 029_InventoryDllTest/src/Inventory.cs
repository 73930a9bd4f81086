/*
 * Holds a machine inventory as one list per hardware or software family, plus PC name, date and
 * time strings, and also builds an XML inventory of the local machine. The constructor starts
 * every list and every string empty, and the list properties hand out and replace those same list
 * objects. GetInventoryInfo picks one list by the WMI class value and returns the first entry
 * whose identifying property equals the given id. GenerateLocalInventory does not touch the stored
 * lists: it builds a Root element, adds a Metadata block, then imports the HARDWARE and SOFTWARE
 * documents that the two private collectors assemble from fresh InventoryInfo objects.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Management;
using System.Xml;

namespace InventoryDllTest
{
	/// <summary>
	/// None of the shown methods add entries to the lists, so what GetInventoryInfo can find
	/// depends entirely on what callers put there through the list properties.
	/// </summary>
	public class Inventory
	{
		/// <summary>
		/// PRIVATE MEMBERS - This class encapsulates all inventory 
		/// items as in lists.
		/// For detailed information - @see All hardware and software
		/// documents.
		/// </summary>
		private string _strPCName;
		/// <summary>
		/// Date and Time only hold what callers assign; GenerateLocalInventory writes its own
		/// timestamp into the XML and leaves these two fields unchanged.
		/// </summary>
		private string _strDate;
		private string _strTime;
		/// <summary>
		/// Each list field below backs the property of the same family and is searched by the
		/// matching branch of GetInventoryInfo.
		/// </summary>
		private List<InventoryInfo_IEEE1394Controller> _1394;
		private List<InventoryInfo_BaseBoard> _bb;
		private List<InventoryInfo_Battery> _battery;
		private List<InventoryInfo_BIOS> _bios;
		private List<InventoryInfo_CDROM> _cdrom;
		private List<InventoryInfo_ComputerSystem> _cs;
		private List<InventoryInfo_DiskDrive> _dd;
		private List<InventoryInfo_Display> _display;
		private List<InventoryInfo_Fan> _fan;
		private List<InventoryInfo_HeatPipe> _hp;
		private List<InventoryInfo_IdeController> _ide;
		private List<InventoryInfo_IrDevice> _ir;
		private List<InventoryInfo_Keyboard> _keyboard;
		/// <summary>
		/// Exposed as MemoryBank and searched under the MEMORY class value.
		/// </summary>
		private List<InventoryInfo_Memory> _memoryBank;
		private List<InventoryInfo_NetworkAdapter> _na;
		/// <summary>
		/// Exposed as OperatingSystem and searched under the OS class value.
		/// </summary>
		private List<InventoryInfo_OS> _os;
		private List<InventoryInfo_ParallelPort> _pp;
		private List<InventoryInfo_PcmciaController> _pcmcia;
		private List<InventoryInfo_PointingDevice> _pd;
		private List<InventoryInfo_PortableBattery> _pb;
		private List<InventoryInfo_PortConnector> _pc;
		private List<InventoryInfo_POTSModem> _pots;
		private List<InventoryInfo_Printer> _printer;
		private List<InventoryInfo_Processor> _proc;
		private List<InventoryInfo_Product> _prod;
		private List<InventoryInfo_Refrigeration> _refrigeration;
		private List<InventoryInfo_ScsiController> _scsi;
		private List<InventoryInfo_SerialPort> _sp;
		private List<InventoryInfo_Sound> _sound;
		private List<InventoryInfo_SystemEnclosure> _se;
		private List<InventoryInfo_UsbController> _usb;
		private List<InventoryInfo_VideoAdapter> _va;

		/// <summary>
		/// PUBLIC MAMBERS - This class encapsulates all inventory 
		/// items as in lists.
		/// For detailed information - @see All hardware and software
		/// documents.
		/// </summary>
		public string PCName
		{
			// GenerateLocalInventory does not read this value; it writes Environment.MachineName
			// into the XML instead.
			get { return _strPCName; }
			set { _strPCName = value; }
		}

		public string Date
		{
			get { return _strDate; }
			set { _strDate = value; }
		}

		public string Time
		{
			get { return _strTime; }
			set { _strTime = value; }
		}

		/// <summary>
		/// Every list getter returns the stored list object itself, not a copy, so items added
		/// through it become visible to GetInventoryInfo straight away.
		/// </summary>
		public List<InventoryInfo_IEEE1394Controller> IEEE1394Controller
		{
			get { return _1394; }
			// Every list setter accepts any list, null included; a null list makes the matching
			// GetInventoryInfo branch throw NullReferenceException as soon as its foreach starts.
			set { _1394 = value; }
		}

		public List<InventoryInfo_BaseBoard> BaseBoard
		{
			get { return _bb; }
			set { _bb = value; }
		}

		public List<InventoryInfo_Battery> Battery
		{
			get { return _battery; }
			set { _battery = value; }
		}

		public List<InventoryInfo_BIOS> BIOS
		{
			get { return _bios; }
			set { _bios = value; }
		}

		public List<InventoryInfo_CDROM> CDROM
		{
			get { return _cdrom; }
			set { _cdrom = value; }
		}

		public List<InventoryInfo_ComputerSystem> ComputerSystem
		{
			get { return _cs; }
			set { _cs = value; }
		}

		public List<InventoryInfo_DiskDrive> DiskDrive
		{
			get { return _dd; }
			set { _dd = value; }
		}

		public List<InventoryInfo_Display> Display
		{
			get { return _display; }
			set { _display = value; }
		}

		public List<InventoryInfo_Fan> Fan
		{
			get { return _fan; }
			set { _fan = value; }
		}

		public List<InventoryInfo_HeatPipe> HeatPipe
		{
			get { return _hp; }
			set { _hp = value; }
		}

		public List<InventoryInfo_IdeController> IdeController
		{
			get { return _ide; }
			set { _ide = value; }
		}

		public List<InventoryInfo_IrDevice> IrDevice
		{
			get { return _ir; }
			set { _ir = value; }
		}

		public List<InventoryInfo_Keyboard> Keyboard
		{
			get { return _keyboard; }
			set { _keyboard = value; }
		}

		public List<InventoryInfo_Memory> MemoryBank
		{
			get { return _memoryBank; }
			set { _memoryBank = value; }
		}

		public List<InventoryInfo_NetworkAdapter> NetworkAdapter
		{
			get { return _na; }
			set { _na = value; }
		}

		public List<InventoryInfo_OS> OperatingSystem
		{
			get { return _os; }
			set { _os = value; }
		}

		public List<InventoryInfo_ParallelPort> ParallelPort
		{
			get { return _pp; }
			set { _pp = value; }
		}

		public List<InventoryInfo_PcmciaController> PcmciaController
		{
			get { return _pcmcia; }
			set { _pcmcia = value; }
		}

		public List<InventoryInfo_PointingDevice> PointingDevice
		{
			get { return _pd; }
			set { _pd = value; }
		}

		public List<InventoryInfo_PortableBattery> PortableBattery
		{
			get { return _pb; }
			set { _pb = value; }
		}

		public List<InventoryInfo_PortConnector> PortConnector
		{
			get { return _pc; }
			set { _pc = value; }
		}

		public List<InventoryInfo_POTSModem> POTSModem
		{
			get { return _pots; }
			set { _pots = value; }
		}

		public List<InventoryInfo_Printer> Printer
		{
			get { return _printer; }
			set { _printer = value; }
		}

		public List<InventoryInfo_Processor> Processor
		{
			get { return _proc; }
			set { _proc = value; }
		}

		public List<InventoryInfo_Product> Product
		{
			get { return _prod; }
			set { _prod = value; }
		}

		public List<InventoryInfo_Refrigeration> Refrigeration
		{
			get { return _refrigeration; }
			set { _refrigeration = value; }
		}

		public List<InventoryInfo_ScsiController> ScsiController
		{
			get { return _scsi; }
			set { _scsi = value; }
		}

		public List<InventoryInfo_SerialPort> SerialPort
		{
			get { return _sp; }
			set { _sp = value; }
		}

		public List<InventoryInfo_Sound> Sound
		{
			get { return _sound; }
			set { _sound = value; }
		}

		public List<InventoryInfo_SystemEnclosure> SystemEnclosure
		{
			get { return _se; }
			set { _se = value; }
		}

		public List<InventoryInfo_UsbController> UsbController
		{
			get { return _usb; }
			set { _usb = value; }
		}

		public List<InventoryInfo_VideoAdapter> VideoAdapter
		{
			get { return _va; }
			set { _va = value; }
		}
		
		/// <summary>
		/// Management object manager
		/// </summary>
		private ManagementScope _OMS = new ManagementScope();
		
		/// <summary>
		/// Constructor
		/// </summary>
		public Inventory()
		{
			_OMS = new ManagementScope();
			// Strings start as empty strings rather than null, so PCName, Date and Time return
			// text even if never assigned.
			_strPCName = "";
			_strDate = "";
			_strTime = "";
			// Every list starts empty and non-null, so GetInventoryInfo can loop over any of them
			// at once and returns null for every id until entries are added.
			_1394 = new List<InventoryInfo_IEEE1394Controller>();
			_bb = new List<InventoryInfo_BaseBoard>();
			_battery = new List<InventoryInfo_Battery>();
			_bios = new List<InventoryInfo_BIOS>();
			_cdrom = new List<InventoryInfo_CDROM>();
			_cs = new List<InventoryInfo_ComputerSystem>();
			_dd = new List<InventoryInfo_DiskDrive>();
			_display = new List<InventoryInfo_Display>();
			_fan = new List<InventoryInfo_Fan>();
			_hp = new List<InventoryInfo_HeatPipe>();
			_ide = new List<InventoryInfo_IdeController>();
			_ir = new List<InventoryInfo_IrDevice>();
			_keyboard = new List<InventoryInfo_Keyboard>();
			_memoryBank = new List<InventoryInfo_Memory>();
			_na = new List<InventoryInfo_NetworkAdapter>();
			_os = new List<InventoryInfo_OS>();
			_pp = new List<InventoryInfo_ParallelPort>();
			_pcmcia = new List<InventoryInfo_PcmciaController>();
			_pd = new List<InventoryInfo_PointingDevice>();
			_pb = new List<InventoryInfo_PortableBattery>();
			_pc = new List<InventoryInfo_PortConnector>();
			_pots = new List<InventoryInfo_POTSModem>();
			_printer = new List<InventoryInfo_Printer>();
			_proc = new List<InventoryInfo_Processor>();
			_prod = new List<InventoryInfo_Product>();
			_refrigeration = new List<InventoryInfo_Refrigeration>();
			_scsi = new List<InventoryInfo_ScsiController>();
			_sp = new List<InventoryInfo_SerialPort>();
			_sound = new List<InventoryInfo_Sound>();
			_se = new List<InventoryInfo_SystemEnclosure>();
			_usb = new List<InventoryInfo_UsbController>();
			_va = new List<InventoryInfo_VideoAdapter>();
		}
		
		/// <summary>
		/// Destructor
		/// </summary>
		~Inventory()
		{
		}
		

		/// <summary>
		/// Returns the matchng inventory info for a givem inventory class and its id.
		/// </summary>
		/// <param name="cls"> The wmi class</param>
		/// <param name="id">The id of the item in the class, Here property Name is 
		/// assumed to be the item id 
		/// (Special cases - for various item types)</param>
		/// <returns>InventoroyInfo_Base object, to be casted to the class
		/// specific inventory info object</returns>
		public InventoryInfo_Base GetInventoryInfo(EInventoryItem_WMIClass cls, string id)
		{
			// The chain of class checks chooses exactly one list. Inside it the loop returns the
			// first entry whose id property equals id under ordinal, case-sensitive string
			// equality. With two entries sharing an id, the one earlier in the list wins; a null
			// id matches an entry whose property is null.
			if (cls == EInventoryItem_WMIClass.BASEBOARD)
			{
				// Baseboard entries match on Name, like most families here; disk drives and modems
				// match on Model and sound devices on Manufacturer.
				foreach (InventoryInfo_BaseBoard i in _bb)
					if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.BATTERY)
			{
				foreach (InventoryInfo_Battery i in _battery)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.BIOS)
			{
				foreach (InventoryInfo_BIOS i in _bios)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.CDROM)
			{
				foreach (InventoryInfo_CDROM i in _cdrom)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.COMPUTERSYSTEM)
			{
				foreach (InventoryInfo_ComputerSystem i in _cs)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.DISKDRIVE)
			{
				// Disk drives match on Model, not Name, so passing a drive's Name finds nothing
				// unless it happens to equal some drive's Model.
				foreach (InventoryInfo_DiskDrive i in _dd)
				if (i.Model == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.DISPLAY)
			{
				foreach (InventoryInfo_Display i in _display)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.FAN)
			{
				foreach (InventoryInfo_Fan i in _fan)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.HEATPIPE)
			{
				foreach (InventoryInfo_HeatPipe i in _hp)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.IDECONTROLLER)
			{
				foreach (InventoryInfo_IdeController i in _ide)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.IEEE1394CONTROLLER)
			{
				// IEEE1394 controllers live in _1394 and match on Name.
				foreach (InventoryInfo_IEEE1394Controller i in _1394)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.IRDEVICE)
			{
				foreach (InventoryInfo_IrDevice i in _ir)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.KEYBOARD)
			{
				foreach (InventoryInfo_Keyboard i in _keyboard)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.MEMORY)
			{
				// The MEMORY class value searches _memoryBank.
				foreach (InventoryInfo_Memory i in _memoryBank)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.NETWORKADAPTER)
			{
				foreach (InventoryInfo_NetworkAdapter i in _na)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.OS)
			{
				// The OS class value searches _os, the list behind OperatingSystem.
				foreach (InventoryInfo_OS i in _os)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.PARALLELPORT)
			{
				foreach (InventoryInfo_ParallelPort i in _pp)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.PCMCIA)
			{
				foreach (InventoryInfo_PcmciaController i in _pcmcia)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.POINTINGDEVICE)
			{
				foreach (InventoryInfo_PointingDevice i in _pd)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.PORTABLEBATTERY)
			{
				foreach (InventoryInfo_PortableBattery i in _pb)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.PORTCONNECTOR)
			{
				foreach (InventoryInfo_PortConnector i in _pc)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.POTSMODEM)
			{
				// Modems match on Model rather than Name.
				foreach (InventoryInfo_POTSModem i in _pots)
				if (i.Model == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.PRINTER)
			{
				foreach (InventoryInfo_Printer i in _printer)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.PROCESSOR)
			{
				foreach (InventoryInfo_Processor i in _proc)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.PRODUCT)
			{
				foreach (InventoryInfo_Product i in _prod)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.REFRIGERATION)
			{
				foreach (InventoryInfo_Refrigeration i in _refrigeration)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.SCSICONTROLLER)
			{
				foreach (InventoryInfo_ScsiController i in _scsi)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.SERIALPORT)
			{
				foreach (InventoryInfo_SerialPort i in _sp)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.SOUND)
			{
				// Sound devices match on Manufacturer, so among several devices from one
				// manufacturer only the first in the list is returned.
				foreach (InventoryInfo_Sound i in _sound)
				if (i.Manufacturer == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.SYSTEMENCLOSURE)
			{
				foreach (InventoryInfo_SystemEnclosure i in _se)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.USBCONTROLLER)
			{
				foreach (InventoryInfo_UsbController i in _usb)
				if (i.Name == id)
					return i;
			}
			else if (cls == EInventoryItem_WMIClass.VIDEOADAPTER)
			{
				foreach (InventoryInfo_VideoAdapter i in _va)
				if (i.Name == id)
					return i;
			}
		// Reached when the chosen list holds no match, or when cls equals none of the class values
		// tested above; the caller must check for null before casting.
		return null;
		}


		/// <summary>
		/// Generates and retrives a local Xml inventory document for the
		/// platform independant inventory class
		/// </summary>
		/// <returns>XmlDocument</returns>
		public XmlDocument GenerateLocalInventory()
		{
			// A new document is built on every call, and nothing from it is stored in this
			// object's fields.
			XmlDocument xmlInv = null;
			xmlInv = new XmlDocument();
			// Create the root node here
			XmlElement rootNode = xmlInv.CreateElement("Root");
			// Root is the document element; Metadata and the two imported sections all become its
			// children.
			xmlInv.AppendChild(rootNode);
			// BuildMetadata here
			XmlElement mdNode = XMLHelper.XmlCreateChildNode(xmlInv, rootNode, "Metadata");
			// Add  PCName to the metadata
			XMLHelper.XmlCreateChildTextNode(xmlInv, mdNode, "PCName", System.Environment.MachineName);
			// Add the date and time to the Metadata
			System.DateTime now = System.DateTime.Now;
			// strBldr receives the date and strBldrnew the 24-hour time; both are read from the
			// single now value, so they describe the same instant.
			System.Text.StringBuilder strBldr = new System.Text.StringBuilder();
			System.Text.StringBuilder strBldrnew = new System.Text.StringBuilder();
			// The date is day, then month, then year, separated by slashes; day and month are not
			// zero-padded, so single-digit values stay one character wide.
			strBldr.Append(now.Day.ToString() + "/" + now.Month.ToString() + "/" + now.Year.ToString());
			// Each time part below 10 gets a leading zero; for example 9 h 5 min 7 s gives
			// 09:05:07, and 14 h 30 min 0 s gives 14:30:00.
			strBldrnew.Append((now.Hour < 10) ? "0" + now.Hour.ToString() + ":" : now.Hour.ToString() + ":");
			strBldrnew.Append((now.Minute < 10) ? "0" + now.Minute.ToString() + ":" : now.Minute.ToString() + ":");
			// The seconds part has no trailing colon, so the time string ends with the two second
			// digits.
			strBldrnew.Append((now.Second < 10) ? "0" + now.Second.ToString() : now.Second.ToString());
			// Date and Time are written as separate text elements under Metadata, after PCName.
			XMLHelper.XmlCreateChildTextNode(xmlInv, mdNode, "Date", strBldr.ToString());
			XMLHelper.XmlCreateChildTextNode(xmlInv, mdNode, "Time", strBldrnew.ToString());

			// Collect and add the Hardware stuff
			XmlNode hardNode = this.CollectHardwareInfoFromSystem().FirstChild;
			// The HARDWARE element belongs to the document that CollectHardwareInfoFromSystem
			// built. ImportNode with deep set to true copies it and all its descendants into
			// xmlInv; appending a node that belongs to another document would throw
			// ArgumentException.
			rootNode.AppendChild(xmlInv.ImportNode(hardNode, true));
			// Collect and add the software stuff
			XmlNode softNode = this.CollectSoftwareInfoFromSystem().FirstChild;
			// SOFTWARE is appended after HARDWARE, so Root's children come out in the order
			// Metadata, HARDWARE, SOFTWARE.
			rootNode.AppendChild(xmlInv.ImportNode(softNode, true));
			// The caller receives a document that holds no XML declaration, only the Root element
			// tree.
			return xmlInv;
		}

		/// <summary>
		/// Collecting Hardware info
		/// </summary>
		/// <returns>xmldocument "Hardware"</returns>
		private XmlDocument CollectHardwareInfoFromSystem()
		{

			// Builds a standalone document whose only root element is named by
			// EInventoryItem_Main.HARDWARE.ToString(); each family collector below adds one
			// imported child to it.
			XmlDocument xmlInv = null;
			xmlInv = new XmlDocument();
			// Create the root node here
			XmlElement rootNode = xmlInv.CreateElement(EInventoryItem_Main.HARDWARE.ToString());
			// Because this root is the only node appended, it is the document's FirstChild, which
			// GenerateLocalInventory relies on when it imports the section.
			xmlInv.AppendChild(rootNode);

			// baseboard
			InventoryInfo_BaseBoard bbinfo = new InventoryInfo_BaseBoard();
			XmlDocument infoXML = null;
			// Each family uses a fresh collector instance that is dropped afterwards. A null
			// result leaves that family out. Otherwise the first child of the returned document is
			// deep-imported and appended, so the order of these blocks is the element order in the
			// output.
			infoXML = bbinfo.CollectInfo();
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));

			//processor
			InventoryInfo_Processor prseinfo = new InventoryInfo_Processor();
			infoXML = null;
			// The families follow a fixed order: baseboard, processor, BIOS, memory, storage and
			// controllers, ports, network, display and video, input devices, sound, printer,
			// modem, cooling, enclosure and batteries. Moving a block moves its element in the
			// XML.
			infoXML = prseinfo.CollectInfo();
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));

			//BIOS
			InventoryInfo_BIOS biosinfo = new InventoryInfo_BIOS();
			infoXML = null;
			infoXML = biosinfo.CollectInfo();
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));

			//memory
			InventoryInfo_Memory meminfo = new InventoryInfo_Memory();
			infoXML = null;
			infoXML = meminfo.CollectInfo();
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));

			//diskdrive
			InventoryInfo_DiskDrive dskdriveinfo = new InventoryInfo_DiskDrive();
			infoXML = null;
			// Disk drives and CD-ROM drives come from separate collectors and end up as sibling
			// elements.
			infoXML = dskdriveinfo.CollectInfo();
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));

			//cd rom
			InventoryInfo_CDROM cdromdiskinfo = new InventoryInfo_CDROM();
			infoXML = null;
			infoXML = cdromdiskinfo.CollectInfo();
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));

			//ide controller
			InventoryInfo_IdeController idecontrlrinfo = new InventoryInfo_IdeController();
			infoXML = null;
			infoXML = idecontrlrinfo.CollectInfo();
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));

			//scsi controller
			InventoryInfo_ScsiController scsicontrlrinfo = new InventoryInfo_ScsiController();
			infoXML = null;
			infoXML = scsicontrlrinfo.CollectInfo();
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));

			// IEEE1394
			InventoryInfo_IEEE1394Controller ieeeinfo = new InventoryInfo_IEEE1394Controller();
			infoXML = null;
			// Controller families follow one another: IDE, SCSI, IEEE1394, USB and PCMCIA, each
			// skipped on a null result.
			infoXML = ieeeinfo.CollectInfo();
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));

			// USB
			InventoryInfo_UsbController usbinfo = new InventoryInfo_UsbController();
			infoXML = null;
			infoXML = usbinfo.CollectInfo();
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));
			// pcmcia
			InventoryInfo_PcmciaController pcmciainfo = new InventoryInfo_PcmciaController();
			infoXML = null;
			infoXML = pcmciainfo.CollectInfo();
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));

			// serial port
			InventoryInfo_SerialPort sepinfo = new InventoryInfo_SerialPort();
			infoXML = null;
			infoXML = sepinfo.CollectInfo();
			// Serial port, parallel port and port connector are collected separately, so each
			// yields its own element, or none if its collector returns null.
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));

			// parallel port
			InventoryInfo_ParallelPort parallelpinfo = new InventoryInfo_ParallelPort();
			infoXML = null;
			infoXML = parallelpinfo.CollectInfo();
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));

			// port connector
			InventoryInfo_PortConnector pcinfo = new InventoryInfo_PortConnector();
			infoXML = null;
			infoXML = pcinfo.CollectInfo();
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));

			// IrdaController
			InventoryInfo_IrDevice irdvcinfo = new InventoryInfo_IrDevice();
			infoXML = null;
			infoXML = irdvcinfo.CollectInfo();
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));

			// networkadapter
			InventoryInfo_NetworkAdapter neadapterinfo = new InventoryInfo_NetworkAdapter();
			infoXML = null;
			infoXML = neadapterinfo.CollectInfo();
			// Network adapter details go under HARDWARE; computer system, OS and product details
			// are gathered by CollectSoftwareInfoFromSystem instead.
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));
			//display
			InventoryInfo_Display displayinfo = new InventoryInfo_Display();
			infoXML = null;
			infoXML = displayinfo.CollectInfo();
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));
			// videoadapter
			InventoryInfo_VideoAdapter videoadapterinfo = new InventoryInfo_VideoAdapter();
			infoXML = null;
			infoXML = videoadapterinfo.CollectInfo();
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));
			//keyboard
			InventoryInfo_Keyboard keyboardinfo = new InventoryInfo_Keyboard();
			infoXML = null;
			infoXML = keyboardinfo.CollectInfo();
			// Keyboard and pointing device follow display and video adapter, keeping the input
			// devices together.
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));
			//pointingdevice
			InventoryInfo_PointingDevice piontingdeviceinfo = new InventoryInfo_PointingDevice();
			infoXML = null;
			infoXML = piontingdeviceinfo.CollectInfo();
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));
			// sound
			InventoryInfo_Sound soundinfo = new InventoryInfo_Sound();
			infoXML = null;
			infoXML = soundinfo.CollectInfo();
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));
			// printer
			InventoryInfo_Printer printerinfo = new InventoryInfo_Printer();
			infoXML = null;
			infoXML = printerinfo.CollectInfo();
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));
			// modem
			InventoryInfo_POTSModem potsmodeminfo = new InventoryInfo_POTSModem();
			infoXML = null;
			infoXML = potsmodeminfo.CollectInfo();
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));
			//cooling-fan
			InventoryInfo_Fan fanifo = new InventoryInfo_Fan();
			infoXML = null;
			infoXML = fanifo.CollectInfo();
			// Fan, heat pipe and refrigeration come one after another as the cooling group.
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));
			// heatpipe
			InventoryInfo_HeatPipe heatpipeinfo = new InventoryInfo_HeatPipe();
			infoXML = null;
			infoXML = heatpipeinfo.CollectInfo();
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));
			// refrigeration device
			InventoryInfo_Refrigeration refrigeratioinfo = new InventoryInfo_Refrigeration();
			infoXML = null;
			infoXML = refrigeratioinfo.CollectInfo();
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));
			// systen enclosure
			InventoryInfo_SystemEnclosure sysencinfo = new InventoryInfo_SystemEnclosure();
			infoXML = null;
			infoXML = sysencinfo.CollectInfo();
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));
			//battery
			InventoryInfo_Battery batteryinfo = new InventoryInfo_Battery();
			infoXML = null;
			infoXML = batteryinfo.CollectInfo();
			// Battery and portable battery use separate collectors, so each contributes its own
			// element independently of the other.
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));
			// portable Battery
			InventoryInfo_PortableBattery portbatteryinfo = new InventoryInfo_PortableBattery();
			infoXML = null;
			infoXML = portbatteryinfo.CollectInfo();
			if (infoXML != null)
				rootNode.AppendChild(xmlInv.ImportNode(infoXML.FirstChild, true));
			// The returned document holds the HARDWARE element as its FirstChild, whichever
			// families were skipped.
			return xmlInv;

		}

		/// <summary>
		/// Collecting Software info
		/// </summary>
		/// <returns>xmldocument "Software"</returns>
		private XmlDocument CollectSoftwareInfoFromSystem()
		{
			// Same pattern as the hardware collector, but with three families under a root named
			// by EInventoryItem_Main.SOFTWARE.ToString().
			XmlDocument xmlInv = new XmlDocument();
			//root node
			XmlElement rootNode = xmlInv.CreateElement(EInventoryItem_Main.SOFTWARE.ToString());
			// As the only appended node, this root is the FirstChild that GenerateLocalInventory
			// imports.
			xmlInv.AppendChild(rootNode);
			
			// Computer system details are filed under SOFTWARE here, not under HARDWARE.
			InventoryInfo_ComputerSystem csi = new InventoryInfo_ComputerSystem();
			XmlDocument xmld = null;
		 // xmld holds one family's document at a time; a null return leaves that family out of
		 // SOFTWARE.
		 xmld = csi.CollectInfo();
			if (xmld != null)
				rootNode.AppendChild(xmlInv.ImportNode(xmld.FirstChild, true));

			InventoryInfo_OS osi = new InventoryInfo_OS();
			xmld = null;
			// The OS element follows the computer system element.
			xmld = osi.CollectInfo();
			if (xmld != null)
				rootNode.AppendChild(xmlInv.ImportNode(xmld.FirstChild, true));

			InventoryInfo_Product prodinfo= new InventoryInfo_Product();
			xmld = null;
			// The product collector runs last, so its element, if any, closes the SOFTWARE
			// section.
			xmld = prodinfo.CollectInfo();
			if (xmld != null)
				rootNode.AppendChild(xmlInv.ImportNode(xmld.FirstChild, true));

			// Even if all three collectors return null, the document still holds an empty SOFTWARE
			// element, so GenerateLocalInventory always finds a FirstChild to import.
			return xmlInv;
		}




			}
			}
