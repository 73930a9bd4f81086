namespace InventoryDllTest
{
    /// <summary>
    /// Enumaration of items in the family
    /// </summary>    
    public enum EInventoryItem_SERIALPORT
	{
		NONE = 0,
		AVAILABILITY = 1,
		DEVICEID = 2,
		MAXBAUDRATE = 3,
		NAME = 4,
		PROTOCOLSUPPORTED = 5,
		PROVIDERTYPE = 6,
		STATUS = 7
	}
}
