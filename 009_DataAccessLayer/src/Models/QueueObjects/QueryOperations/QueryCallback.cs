namespace DataAccessLayer.Models.QueueObjects.QueryOperations
{
    /// <summary>
    /// Default callback, used for all query objects
    /// </summary>
    public delegate void ResultCallbackDelegate(IQueryResult result);
}
