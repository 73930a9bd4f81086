/*
 * Queries the databases given to SetDatabases, either all at once with DatabaseIndexed results or
 * one picked by its id.
 */
using System.Collections.Generic;

namespace Data
{
    public interface IDatabaseAggregator
    {
        IEnumerable<DatabaseIndexed<T>> Query<T>(IQuery<IEnumerable<T>> query);
        T Query<T>(long databaseId, IQuery<T> query);
        void SetDatabases(IEnumerable<IDatabase> databases);
    }
}
