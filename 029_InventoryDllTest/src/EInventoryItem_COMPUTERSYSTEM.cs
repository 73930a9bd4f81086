/*
 * Lists computer-system properties as explicitly numbered members from NONE at zero, so adding a
 * member later does not renumber existing ones.
 */
namespace InventoryDllTest
{
    /// <summary>
    /// Enumaration of items in the family
    /// </summary>    
    public enum EInventoryItem_COMPUTERSYSTEM
	{
		/// <summary>
		/// NONE is zero, the default value of an unassigned field of this type.
		/// </summary>
		NONE = 0,
		BOOTUPSTATE = 1, 
		DOMAIN = 2, 
		DOMAINROLE = 3, 
		IRSUPPORTED = 4, 
		MANUFACTURER = 5, 
		MODEL = 6, 
		NAME = 7, 
		NUMBEROFPROCESSORS = 8,
		POWERMGMNTSUPPORT = 9,
		POWERSTATE = 10,
		POWERSUPPLYSTATE = 11, 
		STATUS = 12, 
		SYSTEMTYPE = 13, 
		THERMALSTATE = 14, 
		TOTALPYSICALMEM = 15, 
		USERNAME = 16, 
		WAKEUPTYPE = 17,
		LOGGEDINUSERS = 18,
		ADMINUSERS = 19,
		CONNECTEDNETWORKADAPTERS = 20
	}

}
