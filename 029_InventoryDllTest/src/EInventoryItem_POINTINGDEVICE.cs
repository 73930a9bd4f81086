namespace InventoryDllTest
{
    /// <summary>
    /// Enumaration of items in the family
    /// </summary>    
    public enum EInventoryItem_POINTINGDEVICE
	{
		NONE = 0,
		AVAILABILITY = 1,
		DEVICEID = 2,
		DEVICEINTERFACE = 3,
		HARDWARETYPE = 4,
		MANUFACTURER = 5,
		NAME = 6,
		NUMBEROFBUTTONS = 7,
		RESOLUTION = 8,
		SAMPLERATE = 9,
		STATUS = 10,
		TYPE = 11
	}
}
