namespace InventoryDllTest
{
    /// <summary>
    /// Enumaration of items in the family
    /// </summary>    
    public enum EInventoryItem_Main
	{
		NONE = 0,
		ITEM = 1,
		ELEMENT = 2,
		HARDWARE = 3,
		SOFTWARE = 4
	}
}
