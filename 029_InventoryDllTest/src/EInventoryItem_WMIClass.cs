namespace InventoryDllTest
{
    /// <summary>
    /// Enumaration of items in the family
    /// </summary>    
    public enum EInventoryItem_WMIClass
	{
		NONE = 0,
		BASEBOARD = 1,
		BATTERY = 2,
		BIOS = 3,
		CDROM = 4,
		COMPUTERSYSTEM = 5,
		DISKDRIVE = 6,
		DISPLAY = 7,
		FAN = 8,
		HEATPIPE = 9,
		IDECONTROLLER = 10,
		IEEE1394CONTROLLER = 11,
		IRDEVICE = 12,
		KEYBOARD = 13,
		MEMORY = 14,
		NETWORKADAPTER = 15,
		OS = 16,
		PARALLELPORT = 17,
		PCMCIA = 18,
		POINTINGDEVICE = 19,
		PORTABLEBATTERY = 20,
		PORTCONNECTOR = 21,
		POTSMODEM = 22,
		PRINTER = 23,
		PROCESSOR = 24,
		PRODUCT = 25,
		REFRIGERATION = 26,
		SCSICONTROLLER = 27,
		SERIALPORT = 28,
		SOUND = 29,
		SYSTEMENCLOSURE = 30,
		USBCONTROLLER = 31,
		VIDEOADAPTER = 32
	}
}
