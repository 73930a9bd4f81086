using DataAccessLayer.Models.QueueObjects.DataOperations.Results;

namespace DataAccessLayer.Models.QueueObjects.DataOperations
{
    /// <summary>
    /// Holds result of backup operation, this callback is run on all backup operations, including scheduled backup
    /// </summary>
    public delegate void BackupComplete(BackupResult result);

    /// <summary>
    /// Identifies the outcome of a backup operation
    /// </summary>
    public enum BackupOpResult
    {
        /// <summary>
        /// Operation completed successfully
        /// </summary>
        Completed,

        /// <summary>
        /// No datasources identified as suitable for backup
        /// </summary>
        NoEligibleDatasources,

        /// <summary>
        /// No space remaining on specified target
        /// </summary>
        NoSpaceAtTarget,

        /// <summary>
        /// Target backup directory already contains one or more sub folders rep datasource inside the target directory. (This implies that the target directory is not targeting the correct server)
        /// </summary>
        TargetAlreadyExists,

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
