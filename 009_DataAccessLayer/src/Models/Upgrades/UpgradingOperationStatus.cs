namespace DataAccessLayer.Models.Upgrades
{
    public enum UpgradingOperationStatus
    {
        /// <summary>
        /// Waiting to being operation
        /// </summary>
        Waiting,

        /// <summary>
        /// Ensuring that the specified target provider has the correct access privliages
        /// </summary>
        VerifyTarget,

        /// <summary>
        /// Creates the new datasource entry and inserts datasource info into the target table
        /// </summary>
        CreateTarget,

        /// <summary>
        /// Performs any on the fly schema changes that may or may not be suitable for the upgrade
        /// </summary>
        PreFixTarget,

        /// <summary>
        /// Copys all of the data from the source to the target
        /// </summary>
        CopyData,

        /// <summary>
        /// Performs other schema changes on the target. Index / DDL changes etc.
        /// </summary>
        PostFixTarget,

        /// <summary>
        /// Validates the target after the migration, checks for specific aspects (object counts, table structures)
        /// </summary>
        Validate,

        /// <summary>
        /// Operation is complete
        /// </summary>
        Complete
    }
}
