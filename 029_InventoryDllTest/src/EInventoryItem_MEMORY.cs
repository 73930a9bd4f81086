namespace InventoryDllTest
{
    /// <summary>
    /// Enumaration of items in the family
    /// </summary>    
    public enum EInventoryItem_MEMORY
	{
		NONE = 0,
		CAPACITY = 1,
		FORMFACTOR = 2,
		HOTSWAPABLE = 3,
		LABEL = 4,
		MANUFACTURER = 5,
		MODEL = 6,
		NAME = 7,
		SERIAL = 8,
		SPEED = 9,
		TYPE = 10
	}
}
