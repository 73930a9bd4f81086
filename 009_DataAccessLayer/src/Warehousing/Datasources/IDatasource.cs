using DataAccessLayer.Models.Datasources;
using System;

namespace DataAccessLayer.Warehousing.Datasources
{
    /// <summary>
    /// Defines a datasource object that represents a container for given data that is tied to a database connection
    /// </summary>
    public interface IDatasource
    {
        /// <summary>
        /// Identifier for Datasource
        /// </summary>
        int Id { get; set; }

        /// <summary>
        /// Name of datasource, recommended to use for SQLite based or SQL based datasources (maps to database name which is correct for the following datasources)
        /// </summary>
        string Name { get; set; }

        /// <summary>
        /// Date of first item in datasource (set when using Datasource Add method, overriden in quickadd should that be used)
        /// </summary>
        DateTime StartingDateRange { get; set; }

        /// <summary>
        /// Date of last item in datasource (set when using Datasource Add method, overriden in quickadd should that be used)
        /// </summary>
        DateTime EndingDateRange { get; set; }

        /// <summary>
        /// Amount of space that the datasource currently consumes (can set High / Low thresholds. High = New datasource is created, low = system will try to delete entries from the datasource)
        /// </summary>
        long SizeInMb { get; set; }

        /// <summary>
        /// Connection object
        /// </summary>
        DatasourceConnectionString ConnectionString { get; set; }

        /// <summary>
        /// Connection status
        /// </summary>
        State State { get; set; }

        /// <summary>
        /// Whether the datasource is currently in a state of inserting objects
        /// </summary>
        bool Active { get; set; }
    }
}
