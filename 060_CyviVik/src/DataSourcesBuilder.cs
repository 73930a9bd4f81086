using System;
using System.Collections.Generic;
using System.Linq;
using Data;
using Data.Core.Services;
using Data.Dapper;
using Data.Models;
using Server.Data;
using Server.DataExtraction;

namespace CyviVik
{
    /// <summary>The data sources over the log databases that the master list in the log folder names.</summary>
    public static class DataSourcesBuilder
    {
        public static DataSources Build(string logFileLocation, TimeSpan maxAge, ITransformFactory transformFactory, ILastIdService lastIdService, StreamableDataSourceConfig streamableDataSourceConfig, IFileSourceStatusService fileSourceStatusService, Func<bool> isProvidingCapturesOnly)
        {
            var databaseBuilder = new DatabaseBuilder(new ConnectionStrings(logFileLocation));
            return new DataSources(new MasterListDatabaseProvider(databaseBuilder), maxAge, new ServiceFactory(), transformFactory, lastIdService, streamableDataSourceConfig, fileSourceStatusService, isProvidingCapturesOnly);
        }

        /// <summary>The log databases that the master list names, read again each time they are enumerated.</summary>
        public static IEnumerable<IDatabase> Databases(IDatabaseBuilder builder)
        {
            return new[] { builder }.SelectMany(b => new MasterListDatabaseProvider(b).Databases());
        }

        private class MasterListDatabaseProvider : Server.Data.IDatabaseProvider
        {
            private readonly IDatabaseBuilder _builder;

            public MasterListDatabaseProvider(IDatabaseBuilder builder)
            {
                _builder = builder;
            }

            public IEnumerable<IDatabase> Databases()
            {
                return Databases(new DateTime());
            }

            public IEnumerable<IDatabase> Databases(DateTime timeRange)
            {
                return new DatabaseProviderService(_builder.GetMasterDatabaseProvider()).GetAllDatabases().SortByMostRecentFirst(timeRange)
                    .Select(db => new Database(new Session(db.ConnectionString), db.Id, db.LastModified)).ToList();
            }

            public IDatabase GetGroupsDatabase()
            {
                return _builder.GetGroupsDatabase();
            }
        }
    }
}
