namespace DataAccessLayer.Common
{
    /// <summary>
    /// Common provider types
    /// </summary>
    internal static class Providers
    {
        /// <summary>
        /// Unsupported provider name used for Core framework data source testing when using ReadOnlyDataAccessLayer constructor
        /// </summary>
        internal const string UnknownProvider = "Unknown";

        /// <summary>
        /// SQLServer Provider Type
        /// </summary>
        internal const string SQLServer = "SQLServer";

        /// <summary>
        /// SQLite Provider Type
        /// </summary>
        internal const string SQLite = "SQLite";
    }
}
