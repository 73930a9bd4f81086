namespace InventoryDllTest
{
    /// <summary>
    /// Enumaration of items in the family
    /// </summary>    
    public enum EInventoryItem_PORTCONNECTOR
	{
		NONE = 0,
		INTERNALREFERENCEDESIGNATOR = 1,
		NAME = 2,
		POWEREDON = 3,
		STATUS = 4
	}
}
