/*
 * Describes a registered database by its connection string, and adds extensions that order
 * providers by their file's write time. SortByMostRecentFirst reads a filename from each
 * connection string and keeps only providers whose file exists. It stamps LastModified with the
 * file's last write time and returns those written at or after a cutoff, newest first.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Data.Models;
using log4net;

namespace Data.Models
{    
    public class DatabaseProvider : IEntity
    {
        public long Id { get; set; }

        public string ConnectionString { get; set; }

        public DateTime LastModified { get; set; }
    }

    public static class DatabaseProviderExtensions
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodInfo.GetCurrentMethod().DeclaringType);

        public static IEnumerable<DatabaseProvider> SortByMostRecentFirst(this IEnumerable<DatabaseProvider> allDbs)
        {
            // new DateTime() is DateTime.MinValue, so no existing file is cut off.
            return SortByMostRecentFirst(allDbs, new DateTime());
        }

        public static IEnumerable<DatabaseProvider> SortByMostRecentFirst(this IEnumerable<DatabaseProvider> allDbs, DateTime timeRange)
        {
            var dbs = allDbs.ToList();
            var dbsWithFiles = dbs.Where(db => File.Exists(db.ExtractDbFilename())).ToList();
            // This overwrites LastModified on the caller's own objects.
            dbsWithFiles.ForEach(db => db.LastModified = File.GetLastWriteTime(db.ExtractDbFilename()));

            var dbsInTimeRange = dbsWithFiles.Where(db => db.LastModified >= timeRange).OrderByDescending(db => db.LastModified).ToList();
            // The out-of-range figure counts every provider not returned, including those whose
            // file is missing.
            Log.InfoFormat("{0} databases were written to within query range of : {1}, {2} were out of query range", dbsInTimeRange.Count, timeRange, dbs.Count - dbsInTimeRange.Count);
            return dbsInTimeRange;
        }

        public static string ExtractDbFilename(this DatabaseProvider db)
        {
            try
            {
                var end = db.ConnectionString.IndexOf(";", StringComparison.Ordinal);
                // Takes the text up to the first semicolon, or all of it if there is none, then
                // removes "Data Source=". For example, "Data Source=logs.db;Version=3" gives
                // "logs.db".
                return db.ConnectionString.Substring(0, end < 0 ? db.ConnectionString.Length : end).Replace("Data Source=", "");
            }
            catch (Exception)
            {
                Log.WarnFormat("Could not extract filename from database connection string: {0}",
                    db.ConnectionString);
                // A null connection string throws inside the try and ends up here.
                return "";
            }
        }
    }
}
