namespace DataAccessLayer.Warehousing.Datasources
{
    /// <summary>
    /// Describes a storage object for storing connection strings for given datasources. Can be used with a given Datasource object. Provider name must be specified.
    /// </summary>
    public interface IConnectionString
    {
        /// <summary>
        /// ID
        /// </summary>
        int Id { get; set; }

        /// <summary>
        /// Datasource name
        /// </summary>
        string Name { get; set; }

        /// <summary>
        /// Connection string for datasource
        /// </summary>
        string ConnectionString { get; set; }

        /// <summary>
        /// Provider for datasource
        /// </summary>
        string Provider { get; set; }
    }
}
