namespace InventoryDllTest
{
    /// <summary>
    /// Enumaration of items in the family
    /// </summary>    
    public enum EInventoryItem_SCSICONTROLLER
	{
		NONE = 0,
		AVAILABILITY = 1,
		CAPTION = 2,
		DEVICEID = 3,
		DRIVERNAME = 4,
		HARDWAREVERSION = 5,
		MANUFACTURER = 6,
		MAXTRANSFERATE = 7,
		NAME = 8,
		PROTECTIONMANAGEMENT = 9,
		PROTOCOLSUPPORTED = 10,
		STATUS = 11
	}
}
