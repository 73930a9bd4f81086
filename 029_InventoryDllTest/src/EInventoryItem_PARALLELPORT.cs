namespace InventoryDllTest
{
    /// <summary>
    /// Enumaration of items in the family
    /// </summary>    
    public enum EInventoryItem_PARALLELPORT
	{
		NONE = 0,
		AVAILABILITY = 1,
		DEVICEID = 2,
		NAME = 3,
		STATUS = 4
	}
}
