namespace InventoryDllTest
{
    /// <summary>
    /// Enumaration of items in the family
    /// </summary>    
    public enum EInventoryItem_KEYBOARD
	{
		NONE = 0,
		AVAILABILITY = 1,
		DEVICEID = 2,
		LAYOUT = 3,
		NAME = 4,
		NUMFUNCKEYS = 5,
		STATUS = 6
	}
}
