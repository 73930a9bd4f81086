/*
 * Turns the three connection strings into database handles. Each call builds a fresh Database over
 * a fresh Session, so nothing is cached or shared between calls.
 */
namespace Server.Data
{
    using global::Data;
    using global::Data.Dapper;

    public class DatabaseBuilder : IDatabaseBuilder
    {
        private readonly ConnectionStrings _settings;

        public DatabaseBuilder(ConnectionStrings settings)
        {
            _settings = settings;
        }

        public IDatabase GetDatabase()
        {
            return new Database(new Session(_settings.ServerDatabase));
        }

        public IDatabase GetGroupsDatabase()
        {
            return new Database(new Session(_settings.GroupsDatabase));
        }

        public IDatabase GetMasterDatabaseProvider()
        {
            return new Database(new Session(_settings.MasterDatabaseList));
        }
    }
}
