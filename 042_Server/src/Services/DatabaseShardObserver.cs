/*
 * Keeps the database aggregator's set in step with the access layer's data sources. The
 * constructor subscribes to the add and remove events, and either event replaces the aggregator's
 * databases with the provider's current full list.
 */
using Data;
using DataAccessLayer;
using Server.Data;

namespace Server.Services
{
    public class DatabaseShardObserver : IDatabaseShardObserver
    {
        private IAccessLayer AccessLayer { get; }
        private IDatabaseProvider DatabaseProvider { get; }
        private IDatabaseAggregator DatabaseAggregator { get; }

        public DatabaseShardObserver(IAccessLayer accessLayer, IDatabaseProvider databaseProvider, IDatabaseAggregator databaseAggregator)
        {
            AccessLayer = accessLayer;
            DatabaseProvider = databaseProvider;
            DatabaseAggregator = databaseAggregator;

            // The events carry no details, so both handlers rebuild the whole set from the
            // provider instead of applying a change.
            AccessLayer.SubscribeToNewDatasourceEvent(OnNewDataSource);
            AccessLayer.SubscribeToDatasourceRemovedEvent(OnDatasourceRemoved);
        }

        public void OnNewDataSource()
        {
            NotifyOfShardChange();
        }

        public void OnDatasourceRemoved()
        {
            NotifyOfShardChange();
        }

        /// <summary>
        /// This method will roll complete new database sets to the aggregator.
        /// </summary>
        private void NotifyOfShardChange()
        {
            DatabaseAggregator.SetDatabases(DatabaseProvider.Databases());
        }
    }
}
