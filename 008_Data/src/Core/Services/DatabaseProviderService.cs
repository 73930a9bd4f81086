/*
 * Returns every database provider record by running the GetAllDatabases query on the injected
 * IDatabase, with no filtering or ordering here.
 */
using System.Collections.Generic;
using Data.Models;
using Data.Queries.DatabaseProvider;
using log4net;

namespace Data.Core.Services
{
    public class DatabaseProviderService : IDatabaseProvider
    {
        private readonly IDatabase _database;

        public DatabaseProviderService(IDatabase database)
        {
            _database = database;
        }

        public IEnumerable<DatabaseProvider> GetAllDatabases()
        {
            return _database.Query(new GetAllDatabases());
        }
    }
}
