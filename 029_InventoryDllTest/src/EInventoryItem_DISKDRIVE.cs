namespace InventoryDllTest
{
    /// <summary>
    /// Enumaration of items in the family
    /// </summary>    
    public enum EInventoryItem_DISKDRIVE
	{
		NONE = 0,
		AVAILABILITY = 1, 
		BYTES = 2, 
		DEVICEID = 3, 
		INDEX = 4, 
		INTERFACE = 5, 
		MANUFACTURER = 6, 
		MAXSIZE = 7, 
		MEDIATYPE = 8, 
		MODEL = 9, 
		NAME = 10, 
		STATUS = 11, 
		FREESPACE = 12
	}
}
