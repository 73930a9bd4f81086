namespace InventoryDllTest
{
    /// <summary>
    /// Enumaration of items in the family
    /// </summary>    
    public enum EInventoryItem_FAN
	{
		NONE = 0,
		COOLING = 1,
		AVAILABILITY = 2,
		DEVICEID = 3,
		NAME = 4,
		PNPDEVICEID = 5,
		STATUS = 6,
		VARSPEED = 7
	}
}
