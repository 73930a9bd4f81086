namespace DataAccessLayer.Analysis.Events
{
    public enum EventType
    {
        /// <summary>
        /// New operation was placed into a queue object (one submuission when working with multiple operations)
        /// </summary>
        NewOperationQueued,

        /// <summary>
        /// Operation failed whilst being processed
        /// </summary>
        OperationFailed,

        /// <summary>
        /// Queue encountered a fatal error and has been suspended...
        /// </summary>
        QueueSuspending,

        /// <summary>
        /// Queue was unable to connect to a specific datasource during an operation
        /// </summary>
        ConnectionError,

        /// <summary>
        /// Database has been queried
        /// </summary>
        QueryCompleted,

        /// <summary>
        /// Database has successfully performed an operation
        /// </summary>
        DataOpCompleted
    }
}
