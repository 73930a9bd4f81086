namespace DataAccessLayer.Models.QueueObjects.DataOperations.Vacuum
{
    /// <summary>
    /// Providers result for vacuum operation
    /// </summary>
    public enum VacuumOpResult
    {
        /// <summary>
        /// Operation completed successfully
        /// </summary>
        Completed,

        /// <summary>
        /// No datasources identified as suitable for vacuum
        /// </summary>
        NoEligibleDatasources,

        /// <summary>
        /// Operation failed due to a technical issue, see failure
        /// </summary>
        OperationFailed,

        /// <summary>
        /// Completed, but with warnings
        /// </summary>
        CompletedWithWarnings
    }
}
