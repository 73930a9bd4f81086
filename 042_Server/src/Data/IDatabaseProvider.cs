/*
 * Enumerates all databases or those for a time, and supplies the groups database.
 */
using System;
using System.Collections.Generic;
using Data;

namespace Server.Data
{
    public interface IDatabaseProvider
    {
        IEnumerable<IDatabase> Databases();

        IEnumerable<IDatabase> Databases(DateTime timeRange);

        IDatabase GetGroupsDatabase();
    }
}
