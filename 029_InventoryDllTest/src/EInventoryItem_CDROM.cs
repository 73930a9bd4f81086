using System.Management;

namespace InventoryDllTest
{
    /// <summary>
    /// Enumaration of items in the family
    /// </summary>    
    public enum EInventoryItem_CDROM
    {
        NONE = 0,
        AVAILABILITY = 1,
        DEVICEID = 2,
        DRIVE = 3,
        DRIVEINTEGRITY = 4,
        MANUFACTURER = 5,
        MAXMEDIASIZE = 6,
        MEDIATYPE = 7,
        NAME = 8,
        SIZE = 9,
        STATUS = 10
    }
}
