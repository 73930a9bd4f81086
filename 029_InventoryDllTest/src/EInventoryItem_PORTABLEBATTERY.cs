namespace InventoryDllTest
{
    /// <summary>
    /// Enumaration of items in the family
    /// </summary>    
    public enum EInventoryItem_PORTABLEBATTERY
	{
		NONE = 0,
		AVAILABILITY = 1,
		STATUS = 2,
		CHEMISTRY = 3,
		DESIGNCAPACITY = 4,
		DESIGNVOLTAGE = 5,
		DEVICEID = 6,
		MANUFACTURER = 7,
		NAME = 8,
		ESTIMATEDCHARGEREMAINING = 9,
		ESTIMATEDRUNTIME = 10,
		EXPECTEDLIFE = 11,
		FULLCHARGECAPACITY = 12,
		MAXRECHARGETIME = 13,
		TIMEONBATTERY = 14,
		TIMETOFULLCHARGE = 15
	}
}
