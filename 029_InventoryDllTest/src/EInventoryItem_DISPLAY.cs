namespace InventoryDllTest
{
    /// <summary>
    /// Enumaration of items in the family
    /// </summary>    
    public enum EInventoryItem_DISPLAY
	{
		NONE = 0,
		AVAILABILITY = 1,
		DEVICEID = 2,
		DISPLAYTYPE = 3,
		MANUFACTURER = 4,
		MONITORTYPE = 5,
		NAME = 6,
		PIXELSX = 7,
		PIXELSY = 8,
		HEIGHT = 9,
		WIDTH = 10,
		STATUS = 11
	}
}
