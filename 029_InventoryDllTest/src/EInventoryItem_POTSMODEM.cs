namespace InventoryDllTest
{
    /// <summary>
    /// Enumaration of items in the family
    /// </summary>    
    public enum EInventoryItem_POTSMODEM
	{
		NONE = 0,
		ANSWERMODE = 1,
		ATTACHEDTO = 2,
		AVAILABILITY = 3,
		DEVICEID = 4,
		DEVICETYPE = 5,
		DIALTYPE = 6,
		DRIVERDATE = 7,
		MODEL = 8,
		MODEMINFPATH = 9,
		PORTSUBCLASS = 10,
		PREFIX = 11,
		PROVIDERNAME = 12,
		RINGSBEFOREANSWER = 13,
		STATUS = 14,
		STRINGFORMAT = 15,
		SUPPORTSCALLBACK = 16,
		TIMEOFLASTRESET = 17
	}
}
