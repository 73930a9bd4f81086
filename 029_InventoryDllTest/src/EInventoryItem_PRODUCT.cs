namespace InventoryDllTest
{
    /// <summary>
    /// Enumaration of items in the family
    /// </summary>    
    public enum EInventoryItem_PRODUCT
	{
		NONE = 0,
		INSTALLLOCATION = 1,
		NAME = 2,
		VENDOR = 3,
		VERSION = 4,
		UNINSTALLSTRING = 5,
		INSTALLDATE = 6
	}
}
