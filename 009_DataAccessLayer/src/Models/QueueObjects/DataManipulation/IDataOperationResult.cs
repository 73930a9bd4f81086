namespace DataAccessLayer.Models.QueueObjects.DataManipulation
{
    /// <summary>
    /// Resulting object from DataOperation methods, used to proive caller with progress of overall operation
    /// </summary>
    public interface IDataOperationResult
    {
        /// <summary>
        /// Row ID returned by the operation
        /// </summary>
        int ReturnedRowId { get; set; }
    }
}
