namespace DataAccessLayer.Models.QueueObjects.DataManipulation
{
    /// <summary>
    /// Data operation callback, passed back in result to give you more control in async based operations
    /// </summary>
    public delegate void DataOperationCallbackDelegate(IDataOperationResult result);
}
