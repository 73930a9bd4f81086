namespace InventoryDllTest
{
    /// <summary>
    /// Enumaration of items in the family
    /// </summary>    
    public enum EInventoryItem_SYSTEMENCLOSURE
	{
		NONE = 0,
		AUDIBLEALARM = 1,
		CABLEMANAGEMENTSTRATEGY = 2,
		HEATGENERATION = 3,
		LOCKPRESENT = 4,
		MANUFACTURER = 5,
		MODEL = 6,
		NAME = 7,
		NUMBEROFPOWERCHORDS = 8,
		STATUS = 9,
		TAG = 10,
		VISIBLEALARM = 11
	}
}
