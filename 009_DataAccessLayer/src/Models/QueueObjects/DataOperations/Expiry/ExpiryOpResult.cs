namespace DataAccessLayer.Models.QueueObjects.DataOperations.Expiry
{
    public enum ExpiryOpResult
    {
        /// <summary>
        /// Operation completed successfully
        /// </summary>
        Completed,

        /// <summary>
        /// No datasources identified as suitable for expiry
        /// </summary>
        NoEligibleDatasources,

        /// <summary>
        /// Operation failed due to a technical issue, see failure
        /// </summary>
        OperationFailed,

        /// <summary>
        /// Completed, but with warnings
        /// </summary>
        CompletedWithWarnings,

        /// <summary>
        /// Expiry is disabled, cannot submit QueueObject
        /// </summary>
        ExpiryDisabled
    }
}
