/*
 * Lists battery properties as numbered members, each with an explicit value starting at NONE.
 */
namespace InventoryDllTest
{
    /// <summary>
    /// Enumaration of items in the family
    /// </summary>    
    public enum EInventoryItem_BATTERY
	{
		/// <summary>
		/// NONE is zero, which is also the value of an unassigned field of this enum type.
		/// </summary>
		NONE = 0,
		AVAILABILITY = 1, 
		RECHARGETIME = 2, 
		STATUS = 3, 
		CHEMISTRY = 4, 
		DESIGNCAPACITY = 5, 
		DESIGNVOLTAGE = 6, 
		DEVICEID = 7, 
		ESTIMATEDCHARGEREMAINING = 8,
		ESTIMATEDRUNTIME = 9, 
		EXPECTEDBATTERYLIFE = 10, 
		EXPECTEDLIFE = 11, 
		FULLCHARGECAPACITY = 12, 
		MAXRECHARGETIME = 13, 
		NAME = 14, 
		TIMEONBATTERY = 15, 
		TIMETOFULLCHARGE = 16
	}

}
