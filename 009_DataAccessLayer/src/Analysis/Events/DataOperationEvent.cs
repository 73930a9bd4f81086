using System.Reflection;

namespace DataAccessLayer.Analysis.Events
{
    /// <summary>
    /// Identifies that a data operation has been completed
    /// </summary>
    [Obfuscation(Exclude = true, ApplyToMembers = true)]
    public class DataOperationEvent : EventBase
    {
        /// <summary>
        /// Name of target table
        /// </summary>
        public string Table { get; set; }

        /// <summary>
        /// True if operation was a bulk operation
        /// </summary>
        public bool IsBulkOperation { get; set; }

        /// <summary>
        /// True if DatasourceID is set (not 0)
        /// </summary>
        public bool IsDatasourceSpecified
        {
            get { return DatasourceID != 0; }
        }

        /// <summary>
        /// DatasourceID it targeted
        /// </summary>
        public int DatasourceID { get; set; }

        /// <summary>
        /// Number of operations completed
        /// </summary>
        public int OperationCount { get; set; }

        /// <summary>
        /// True if operation was an update call
        /// </summary>
        public bool IsUpdateOperation { get; set; }

        /// <summary>
        /// True if operation was successful
        /// </summary>
        public bool IsSuccess { get; set; }

        /// <summary>
        /// Identifies that a data operation has been completed
        /// </summary>
        public DataOperationEvent(string table, bool isSuccess, bool isBulk = false, int operationCount = 1, bool isUpdate = false, int datasourceID = 0) : base(EventType.DataOpCompleted)
        {
            Table = table;
            IsSuccess = isSuccess;
            IsBulkOperation = isBulk;
            OperationCount = operationCount;
            IsUpdateOperation = isUpdate;
            DatasourceID = datasourceID;
        }
    }
}
