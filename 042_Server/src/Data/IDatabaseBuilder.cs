/*
 * Supplies the main, groups and master databases.
 */
using Data;

namespace Server.Data
{
    public interface IDatabaseBuilder
    {
        IDatabase GetDatabase();

        IDatabase GetGroupsDatabase();
        IDatabase GetMasterDatabaseProvider();
    }
}
