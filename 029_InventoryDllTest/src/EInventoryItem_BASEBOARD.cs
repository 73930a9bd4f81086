namespace InventoryDllTest
{
    /// <summary>
    /// Enumaration of items in the family
    /// </summary>    
    public enum EInventoryItem_BASEBOARD
	{
		NONE = 0,
		HOSTINGBOARD = 1, 
		MANUFACTURER = 2, 
		MODEL = 3, 
		NAME = 4, 
		PRODUCT = 5, 
		REQUIRESDAUGHTERBOARD = 6, 
		SERIALNUMBER = 7, 
		STATUS = 8, 
		VERSION = 9
	}
}
