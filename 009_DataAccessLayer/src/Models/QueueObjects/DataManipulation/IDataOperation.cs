namespace DataAccessLayer.Models.QueueObjects.DataManipulation
{
    /// <summary>
    /// Defines a content object that holds values required to run a database operation
    /// </summary>
    public interface IDataOperation
    {
        /// <summary>
        /// Name of the Table to operate on
        /// </summary>
        string Table { get; set; }

        /// <summary>
        /// Optionally you can specify a datasource to operate on, targetting a specific datasource will not emit a warning or error if the datasource is not available, allowing you to capture the item and raise an event. The data operation will be attempted once the datasource comes available
        /// </summary>
        int DatasourceID { get; set; }

        /// <summary>
        /// If true, DatasourceID is set by caller, and is not 0
        /// </summary>
        bool IsTargetedAtActiveDatasource();

        /// <summary>
        /// Identifies if object is valid for ops. Override to provide individual validation rules.
        /// </summary>
        bool IsValid();
    }
}
