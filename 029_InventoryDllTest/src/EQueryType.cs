namespace InventoryDllTest
{
    /// <summary>
    /// Kinds of query that QueryManager.Add runs across the inventories
    /// </summary>
    public enum EQueryType
	{
		QueryType_NONE = 0,
		QueryType_FINDALL = 1,
		QueryType_MATCHEXACT = 2,
		QueryType_MATCHSEQ = 3,
		QueryType_AVOIDEXACT = 4,
		QueryType_AVOIDSEQ = 5
	}
}
