namespace InventoryDllTest
{
    /// <summary>
    /// Enumaration of items in the family
    /// </summary>    
    public enum EInventoryItem_PCMCIA
	{
		NONE = 0,
		AVAILABILITY = 1,
		DEVICEID = 2,
		MANUFACTURER = 3,
		NAME = 4,
		STATUS = 5
	}
}
