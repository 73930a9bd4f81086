/*
 * Builds the file paths and SQLite-style connection strings for three databases under one base
 * directory, which is set once in the constructor. Every connection string opens its database with
 * Read Only set.
 */
using System.IO;

namespace Server.Data
{
    public class ConnectionStrings
    {
        public ConnectionStrings(string databaseBaseLocation)
        {
            DatabaseBaseLocation = databaseBaseLocation;
        }

        public const string DatabaseLocation = @"text\Default.sqlite";
        public const string MasterDatabaseLocation = @"text\cata.logs";
        public const string GroupDatabaseLocation = @"groupData.iLogData";
        public string DatabaseBaseLocation { get; private set; }
        /// <summary>
        /// Backslashes in the relative constants become the platform separator, so the same paths
        /// resolve on Windows and Unix-style file systems.
        /// </summary>
        public string DatabasePath => Path.Combine(DatabaseBaseLocation, DatabaseLocation.Replace('\\', Path.DirectorySeparatorChar));
        public string GroupsDatabasePath => Path.Combine(DatabaseBaseLocation, GroupDatabaseLocation);
        public string MasterDatabasePath => Path.Combine(DatabaseBaseLocation, MasterDatabaseLocation.Replace('\\', Path.DirectorySeparatorChar));

        public string ServerDatabase => $"Data Source={DatabasePath};Version=3;Read Only=True;";
        public string GroupsDatabase => $"Data Source={GroupsDatabasePath};Version=3;Read Only=True;";
        public string MasterDatabaseList => $"Data Source={MasterDatabasePath};Version=3;Read Only=True;";
    }
}
