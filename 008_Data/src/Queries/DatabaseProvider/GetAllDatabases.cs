/*
 * Lists each datasource's Id with its connection string, found by joining Datasource to
 * ConnectionStringStore.
 */
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.DatabaseProvider
{
    public class GetAllDatabases : IQuery<IEnumerable<Models.DatabaseProvider>>
    {
        public IEnumerable<Models.DatabaseProvider> Execute(ISession session)
        {
            // The inner join drops any datasource whose ConnectionStringId has no stored string.
            // No parameters are passed.
            var result = session.Query<Models.DatabaseProvider>(@"
                SELECT
                    Datasource.Id,
                    ConnectionStringStore.ConnectionString
                FROM
                    Datasource
                INNER JOIN
                    ConnectionStringStore
                ON
                    Datasource.ConnectionStringId = ConnectionStringStore.Id;");
            return result;
        }
    }
}
