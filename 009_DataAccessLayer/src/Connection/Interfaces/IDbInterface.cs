using System.Data;

namespace DataAccessLayer.Connection.Interfaces
{
    /// <summary>
    /// Interface on how to interact with a generic datasource
    /// </summary>
    public interface IDbInterface
    {
        /// <summary>
        /// Providers name identifies what provider has been used to create the database interface instance, and how to open / test datasource connection strings
        /// </summary>
        string ProviderName { get; }

        /// <summary>
        /// Opens an existing datasource connection
        /// </summary>
        /// <param name="connectionString">Datasource string to open, as retreived from Datasource.ConnectionString.ConnectionString</param>
        /// <returns>Connection object</returns>
        IDbConnection Open(string connectionString);

        /// <summary>
        /// Opens an existing datasource connection
        /// </summary>
        /// <returns>Connection object</returns>
        IDbConnection Open();

        /// <summary>
        /// Creates a new datasource connection
        /// </summary>
        /// <param name="connectionString">Datasource string to open, as retreived from Datasource.ConnectionString.ConnectionString</param>
        /// <returns>Connection object</returns>
        IDbConnection Create(string connectionString);

        /// <summary>
        /// Test a given connection string. Can raise errors to listeners to identify outcome of suitability of given datasource connection
        /// </summary>
        /// <returns>True if datasource is suitable</returns>
        bool Test(string connectionString);
    }
}
