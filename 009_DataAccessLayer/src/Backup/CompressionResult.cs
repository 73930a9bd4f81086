namespace DataAccessLayer.Backup
{
    /// <summary>
    /// Result of packaging operation to return to caller
    /// </summary>
    public enum CompressionResult
    {
        /// <summary>
        /// No file was found at the specified location
        /// </summary>
        FileNotFound,

        /// <summary>
        /// There is already a file at the target location
        /// </summary>
        TargetAlreadyExists,

        /// <summary>
        /// Packaging has failed
        /// </summary>
        Operationfailed,

        /// <summary>
        /// Insufficient space to package file (returned in futer cases)
        /// </summary>
        NoSpaceAtTarget,

        /// <summary>
        /// Operation was successful
        /// </summary>
        Complete,

        /// <summary>
        /// Default beginning value
        /// </summary>
        ValidationComplete
    }
}
