namespace InventoryDllTest
{
    /// <summary>
    /// Enumaration of items in the family
    /// </summary>    
    public enum EInventoryItem_VIDEOADAPTER
	{
		NONE = 0,
		ADAPTERDACTYPE = 1,
		ADAPTERRAM = 2,
		AVAILABILITY = 3,
		CURRENTREFRESHRATE = 4,
		DESCRIPTION = 5,
		DEVICEID = 6,
		DRIVERDATE = 7,
		DRIVERVERSION = 8,
		MAXREFRESHRATE = 9,
		MINREFRESHRATE = 10,
		MONOCHROME = 11,
		NAME = 12,
		PROTOCOLSUPPORTED = 13,
		STATUS = 14,
		VIDEOARCHITECTURE = 15,
		VIDEOMEMORYTYPE = 16,
		VIDEOMODEDESCRIPTION = 17,
		VIDEOPROCESSOR = 18
	}
}
