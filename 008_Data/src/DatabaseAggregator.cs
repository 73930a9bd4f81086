using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace Data {
    public class DatabaseNotFoundException : Exception { }

    public class DatabaseAggregator : IDatabaseAggregator {
        private IEnumerable<IDatabase> Databases { get; set; }
        private readonly ReaderWriterLockSlim databasesLock = new ReaderWriterLockSlim(LockRecursionPolicy.SupportsRecursion);

        public DatabaseAggregator(IEnumerable<IDatabase> databases) {
            Databases = databases;
        }

        public IEnumerable<DatabaseIndexed<T>> Query<T>(IQuery<IEnumerable<T>> query) {
            databasesLock.EnterReadLock();
            try {
                var result = Databases
                    .Select(ExecuteQuery(query))
                    .SelectMany(ToDatabaseIndexed)
                    .ToList();
                return result;
            } finally {
                databasesLock.ExitReadLock();
            }
        }

        private static Func<IDatabase, DatabaseIdAndResult<T>> ExecuteQuery<T>(IQuery<IEnumerable<T>> query) {
            return database => {
                var result = database.Query(query);
                return new DatabaseIdAndResult<T>(database.Id, result);
            };
        }

        private static IEnumerable<DatabaseIndexed<T>> ToDatabaseIndexed<T>(DatabaseIdAndResult<T> databaseIdAndResult) {
            return databaseIdAndResult.Result.Select(r => r.ToDatabaseIndexed(databaseIdAndResult.DatabaseId));
        }

        public T Query<T>(long databaseId, IQuery<T> query) {
            databasesLock.EnterReadLock();
            try {
                if (Databases.All(d => d.Id != databaseId)) {
                    throw new DatabaseNotFoundException();
                }
                var result = Databases
                    .First(d => d.Id == databaseId)
                    .Query(query);
                return result;
            } finally {
                databasesLock.ExitReadLock();
            }
        }

        public void SetDatabases(IEnumerable<IDatabase> databases) {
            databasesLock.EnterWriteLock();
            Databases = databases;
            databasesLock.ExitWriteLock();
        }

        private class DatabaseIdAndResult<T> {
            public DatabaseIdAndResult(long databaseId, IEnumerable<T> result) {
                DatabaseId = databaseId;
                Result = result;
            }

            public long DatabaseId { get; }
            public IEnumerable<T> Result { get; }
        }
    }
}
