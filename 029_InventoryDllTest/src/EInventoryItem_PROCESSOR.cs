namespace InventoryDllTest
{
    /// <summary>
    /// Enumaration of items in the family
    /// </summary>    
    public enum EInventoryItem_PROCESSOR
	{
		NONE = 0,
		ARCHITECTURE = 1,
		AVAILABILITY = 2,
		CAPTION = 3,
		CPUSTATUS = 4,
		CURRENTCLOCKSPEED = 5,
		CURRENTVOLTAGE = 6,
		DEVICEID = 7,
		FAMILY = 8,
		MANUFACTURER = 9,
		MAXCLOCKSPEED = 10,
		NAME = 11,
		PROCESSORID = 12,
		PROCESSORTYPE = 13,
		REVISION = 14,
		ROLE = 15,
		SOCKETDESIGNATION = 16,
		STATUS = 17,
		VERSION = 18
	}
}
