using Dapper;
using DataAccessLayer.Connection;
using DataAccessLayer.Connection.Abstraction;
using DataAccessLayer.Exceptions.Warehousing;
using DataAccessLayer.Extensions;
using DataAccessLayer.Models.Datasources;
using DataAccessLayer.Warehousing.Datasources.Schemas;
using log4net;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;

namespace DataAccessLayer.Warehousing.Datasources
{
    public class DatasourceManager : SQLRepository
    {
        #region Events
        public event EventHandler ManagerFileSchemaResolved;

        public event EventHandler DatasourceUpdated;

        public event EventHandler ManagerFileSchemaIncorrect;

        public event EventHandler<EventArgs.DatasourceEventArgs> ActiveDatasourceChanged;
        #endregion

        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public IEnumerable<Datasource> Datasources { get; private set; }

        public IEnumerable<DatasourceConnectionString> ConnectionStrings { get; private set; }

        private ConnectionFactory ConnFactory { get; set; }

        private string CatalogueFilename { get; set; }

        private string CatalogueFilepath { get; set; }

        private bool UpdateLive { get; set; }

        private string CatalogueConnectionString => String.Format("Data Source={0}{1};Version=3", CatalogueFilepath, CatalogueFilename);

        private Object dataManagerLock = new Object();

        // Managers opened on the same catalogue at once (the warehouse and an upgrade step) would each create a Default datasource.
        private static readonly Object setupLock = new Object();

        public DatasourceManager(string path, string filename)
        {
            this.UpdateLive = true;
            this.CatalogueFilename = filename;
            this.CatalogueFilepath = path;
            lock (setupLock) Setup();
        }

        public DatasourceManager(string filename)
        {
            this.UpdateLive = true;
            this.CatalogueFilename = filename;
            this.CatalogueFilepath = String.Empty;
            lock (setupLock) Setup();
        }

        public DatasourceManager()
        {
            this.UpdateLive = true;
            this.CatalogueFilename = "cata.logs";
            this.CatalogueFilepath = String.Empty;
            lock (setupLock) Setup();
        }

        private Models.Schema.Schema GetDefaultSchema()
        {
            var schema = new SchemaParser();

            var datasourceTable = new DatasourceTable();
            schema.ParseTable(datasourceTable);

            var connectionStringTable = new ConnectionStringStoreTable();
            schema.ParseTable(connectionStringTable);
            return schema.Schema;
        }

        private void Setup()
        {
            this.ConnFactory = new ConnectionFactory();


            var defaultSchema = GetDefaultSchema();

            using (IDbConnection connection = this.ConnFactory.GetConnection("SQLite", CatalogueConnectionString))
            {
                var translator = new SQLiteOPTranslator(connection);

                if (translator.Schema.IsEmpty())
                {
                    translator.CreateSchema(defaultSchema);
                    this.ManagerFileSchemaResolved.Raise(this);
                }
                else
                {
                    //
                    // Check to see whether if there is need to update the Schema. 
                    //
                    var schema = translator.Schema;

                    if (!defaultSchema.Equals(schema))
                    {
                        this.ManagerFileSchemaIncorrect.Raise(this);
                        translator.ResolveSchemaToNewSchema(defaultSchema);
                    }
                }
            }

            EnumerateDatasources();

            if (this.Datasources.Count() == 0)
            {
                this.CreateDefaultDatasource();
            }
        }

        private void EnumerateDatasources()
        {
            using (IDbConnection repository = this.ConnFactory.GetConnection("SQLite", CatalogueConnectionString))
            {
                this.Datasources = this.ExecuteQuery<Datasource, DatasourceConnectionString, Datasource>(repository, Models.Queries.DataSourceQueries.SelectAllDatasource, (datasource, connectionString) =>
                {
                    datasource.ConnectionString = connectionString;
                    return datasource;
                });
                this.ConnectionStrings = this.ExecuteQuery<DatasourceConnectionString>(repository, Models.Queries.ConnectionStringQueries.SelectAllConnectionString);
            }
            this.DatasourceUpdated.Raise(this);
        }

        private void CreateDefaultDatasource()
        {
            var datasource = new Datasource("Default");
            this.AddDatasource(datasource);

            datasource = this.GetDatasource(datasource.Name);

            var conString = new DatasourceConnectionString("Default", "SQLite");
            conString.ConnectionString = String.Format("Data Source={0}{1};Version=3", this.CatalogueFilepath, "Default.sqlite");
            this.AddConnectionString(conString);
            conString = this.GetConnectionString(conString.Name);
            datasource.ConnectionString = conString;

            this.UpdateDatasource(datasource);
            this.DesignateActiveDatasource(datasource);
        }

        #region Data Manager API
        public void SetUpdateLive(bool update)
        {
            this.UpdateLive = update;

            if (UpdateLive == true)
                this.EnumerateDatasources();
        }

        public bool UpdateDatasource(Datasource data)
        {
            using (IDbConnection repository = this.ConnFactory.GetConnection("SQLite", CatalogueConnectionString))
            {
                lock (this.dataManagerLock)
                {
                    int affected = 0;
                    this.ExecuteNonQuery(repository, Models.Queries.DataSourceQueries.UpdateDataSource, out affected, new
                    {
                        data.Id,
                        data.Name,
                        start = data.StartingDateRange,
                        end = data.EndingDateRange,
                        size = data.SizeInMb,
                        data.State,
                        conn = data.ConnectionString == null ? 0 : data.ConnectionString.Id,
                        data.Active
                    });
                }
            }

            if (this.UpdateLive == true)
                this.EnumerateDatasources();

            return true;
        }

        public Boolean AddDatasource(Datasource data)
        {
            if (this.GetDatasource(data.Name) != null)
                return false;

            using (IDbConnection repository = this.ConnFactory.GetConnection("SQLite", CatalogueConnectionString))
            {
                lock (this.dataManagerLock)
                {
                    int affected = 0;
                    this.ExecuteNonQuery(repository, Models.Queries.DataSourceQueries.InsertDatasource, out affected, new
                    {
                        data.Name,
                        start = data.StartingDateRange,
                        end = data.EndingDateRange,
                        size = data.SizeInMb,
                        data.State,
                        data.Active
                    });
                }
            }

            if (this.UpdateLive == true)
                this.EnumerateDatasources();
            return true;
        }

        public bool RemovedDatasource(Datasource data)
        {
            using (var repository = this.ConnFactory.GetConnection("SQLite", CatalogueConnectionString))
            {
                lock (this.dataManagerLock)
                {
                    var affected = 0;
                    this.ExecuteNonQuery(repository, Models.Queries.DataSourceQueries.DeleteDatasource, out affected, new
                    {
                        data.Id
                    });
                }
            }

            if (this.UpdateLive == true)
                this.EnumerateDatasources();
            return true;
        }

        //
        // Connection String 
        //

        public bool AddConnectionString(DatasourceConnectionString connectionString)
        {
            if (this.GetConnectionString(connectionString.Name) != null)
                return false;

            using (IDbConnection repository = this.ConnFactory.GetConnection("SQLite", CatalogueConnectionString))
            {
                int affected = 0;
                this.ExecuteNonQuery(repository, Models.Queries.ConnectionStringQueries.AddConnectionString, out affected, new
                {                
                    connectionString.Name,
                    connectionString.Provider,
                    conn = connectionString.ConnectionString
                });
            }

            if (this.UpdateLive == true)
                this.EnumerateDatasources();
            return true;
        }

        public bool UpdateConnectionString(DatasourceConnectionString connectionString)
        {
            using (var repository = this.ConnFactory.GetConnection("SQLite", CatalogueConnectionString))
            {
                int affected = 0;
                this.ExecuteNonQuery(repository, Models.Queries.ConnectionStringQueries.UpdateConnectionString, out affected, new
                {
                    connectionString.Name,
                    connectionString.Provider,
                    conn = connectionString.ConnectionString,
                    connectionString.Id
                });
            }

            if (this.UpdateLive == true)
                this.EnumerateDatasources();
            return true;
        }

        public bool RemoveConnectionString(DatasourceConnectionString connectionString)
        {
            using (var repository = this.ConnFactory.GetConnection("SQLite", CatalogueConnectionString))
            {
                int affected = 0;
                this.ExecuteNonQuery(repository, Models.Queries.ConnectionStringQueries.DeleteConnectionString, out affected, new
                {
                    connectionString.Id
                });
                this.ExecuteNonQuery(repository, Models.Queries.DataSourceQueries.RemoveReferencesToConnectionString, out affected, new
                {
                    connectionString.Id,
                    state = State.NoConnectionString
                });
            }

            if (this.UpdateLive == true)
                this.EnumerateDatasources();
            return true;
        }
        #endregion

        public bool DesignateActiveDatasource(Datasource datasource)
        {
            using (var repository = this.ConnFactory.GetConnection("SQLite", CatalogueConnectionString))
            {
                var affected = 0;
                this.ExecuteNonQuery(repository, Models.Queries.DataSourceQueries.MarkAllDatasourcesAsInActive, out affected);

                datasource.Active = true;
                this.UpdateDatasource(datasource);
            }

            this.ActiveDatasourceChanged.Raise(this, new EventArgs.DatasourceEventArgs(datasource.Name));
            return true;
        }

        public Datasource GetDatasource(int id)
        {
            return this.Datasources.Where(x => x.Id == id).FirstOrDefault();
        }

        public Datasource GetDefaultDatasource()
        {
            return this.Datasources.Where(x => x.Name == "Default").FirstOrDefault();
        }

        public Datasource GetDatasource(String name)
        {
            return this.Datasources.Where(x => x.Name == name).FirstOrDefault();
        }

        public Datasource GetActiveDatasource()
        {
            return this.Datasources.Where(x => x.Active == true).FirstOrDefault();
        }

        public IEnumerable<Datasource> GetReadyDatasources()
        {
            return this.Datasources.Where(x => x.IsValid());
        }

        public IEnumerable<Datasource> GetNonActiveReadyDatasources()
        {
            return this.Datasources.Where(x => x.IsValid() && x.Active == false);
        }

        public IEnumerable<Datasource> GetDatasourcesForConnectionString(DatasourceConnectionString connString)
        {
            return this.Datasources.Where(x => x.ConnectionString != null && x.ConnectionString.Id == connString.Id);
        }

        public DatasourceConnectionString GetConnectionString(int id)
        {
            return this.ConnectionStrings.Where(x => x.Id == id).FirstOrDefault();
        }

        public DatasourceConnectionString GetConnectionString(String name)
        {
            return this.ConnectionStrings.Where(x => x.Name == name).FirstOrDefault();
        }

        /// <summary>
        /// Create a connection to the data source of the requested datasource, if there is.
        /// </summary>
        /// <param name="datasource"></param>
        /// <returns></returns>
        public IDbConnection GetConnectionForDatasource(Datasource datasource)
        {
            var connString = datasource.ConnectionString;

            if (connString == null)
                throw new ConnectionStringNotFoundException();

            return GetConnectionForConnectionString(connString);
        }

        public IDbConnection GetConnectionForConnectionString(DatasourceConnectionString connString)
        {
            IDbConnection connection;

            try
            {
                var conString = connString.ConnectionStringUnEncrypted;
                var index = conString.IndexOf("=");
                if (index > 0)
                {
                    conString = conString.Substring(index + 1);
                    index = conString.LastIndexOf(Path.DirectorySeparatorChar);
                    if (index > 0)
                    {
                        conString = conString.Substring(0, index);
                        Directory.CreateDirectory(conString);
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Info("Exception creating Database folder: " + ex);
                throw;
            }

            connection = this.ConnFactory.GetConnection(connString.Provider, connString.ConnectionStringUnEncrypted);

            if (connection.IsOpen())
            {
                connection.Execute("PRAGMA journal_mode=WAL;");
            }

            return connection;
        }

        /// <summary>
        /// Get all datasources that overlap the start and end date given. 
        /// </summary>
        /// <param name="start"></param>
        /// <param name="end"></param>
        /// <returns></returns>
        public IEnumerable<Datasource> GetDatasourcesInRange(DateTime start, DateTime end)
        {
            return this.Datasources.Where(x =>
            {
                if ((x.StartingDateRange <= start && x.EndingDateRange >= start)
                    || (x.StartingDateRange <= end && x.EndingDateRange >= end)
                    || (x.StartingDateRange > start && x.EndingDateRange < end))
                {
                    return true;
                }
                else
                {
                    return false;
                }
            });
        }

        public IEnumerable<Datasource> GetDatasourcesInRange(DateTime dateOn)
        {
            return this.Datasources.Where(x => x.StartingDateRange <= dateOn && x.EndingDateRange >= dateOn);
        }

    }
}
