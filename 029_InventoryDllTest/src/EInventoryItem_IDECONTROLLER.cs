namespace InventoryDllTest
{
    /// <summary>
    /// Enumaration of items in the family
    /// </summary>    
    public enum EInventoryItem_IDECONTROLLER
	{
		NONE = 0,
		AVAILABILITY = 1,
		CAPTION = 2,
		DEVICEID = 3,
		MANUFACTURER = 4,
		MAXCONTROL = 5,
		NAME = 6,
		PROTOCOL = 7,
		STATUS = 8
	}
}
