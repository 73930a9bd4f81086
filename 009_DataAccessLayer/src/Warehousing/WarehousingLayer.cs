/*
 * Maintains a catalogue of datasources through a DatasourceManager. It checks each datasource
 * against the configured schema and ownership stamp, and keeps one of them connected as the active
 * datasource. It then runs writes, queries, expiry, vacuum and file backups across the catalogue.
 * Call SetConfig and then Initialise before anything else: validation reads Configuration, and
 * operations with a zero datasource id fall back to the ActiveDatasource connection that
 * Initialise opens. Queries, expiry and vacuum fan out with Parallel.ForEach and merge
 * per-datasource outcomes under a lock, while writes run inside one transaction on a single
 * datasource.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using Dapper;
using DataAccessLayer.Backup;
using DataAccessLayer.Connection.Abstraction;
using DataAccessLayer.EventArgs;
using DataAccessLayer.Exceptions.Connection;
using DataAccessLayer.Exceptions.Warehousing;
using DataAccessLayer.Extensions;
using DataAccessLayer.Models;
using DataAccessLayer.Models.Datasources;
using DataAccessLayer.Models.Queries;
using DataAccessLayer.Models.QueueObjects.DataManipulation;
using DataAccessLayer.Models.QueueObjects.QueryOperations;
using DataAccessLayer.Queries.ComplexQueries;
using DataAccessLayer.Warehousing.Datasources;
using DataAccessLayer.Warehousing.DTO;
using ZenlaLio.Performance;
using log4net;
using DataOperations = DataAccessLayer.Models.QueueObjects.DataOperations;

namespace DataAccessLayer.Warehousing
{
	public class WarehousingLayer
	{
		private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod()?.DeclaringType);

		#region ** Class Events **
		/// <summary>
		/// Raised at the end of Initialise, after every datasource has been validated and the
		/// active connection opened.
		/// </summary>
		public event EventHandler Ready;
		/// <summary>
		/// Raised with the datasource name when stats refresh or metadata insertion hits a
		/// DataAccessException, instead of throwing.
		/// </summary>
		public event EventHandler<DatasourceEventArgs> ConnectionError;
		/// <summary>
		/// Validation runs in parallel during Initialise, so this and the next two events can fire
		/// concurrently from several threads.
		/// </summary>
		public event EventHandler<DatasourceEventArgs> SchemaResolved;
		public event EventHandler<DatasourceEventArgs> DatasourceBecameReady;
		/// <summary>
		/// Carries the caught exception; the datasource's State is set to the matching failure
		/// value at the same time.
		/// </summary>
		public event EventHandler<DatasourceValidationFailureEventArgs> DatasourceFailedValidation;
		public event EventHandler DatasourceAdded;
		public event EventHandler DatasourceRemoved;
		public event EventHandler DatasourceBecameActive;
		#endregion

		/// <summary>
		/// Holds the catalogue of datasources and connection strings and also opens connections and
		/// executes SQL; some calls cast it to SQLRepository.
		/// </summary>
		private DatasourceManager DataManager { get; set; }
		/// <summary>
		/// Connection held open for the active datasource; ConnectActiveDatabase replaces it, and
		/// its DatasourceId stands in when an operation's DatasourceID is 0.
		/// </summary>
		private ActiveConnection ActiveDatasource { get; set; }
		/// <summary>
		/// Supplies a provider-specific translator used for schema, permission, integrity and size
		/// checks.
		/// </summary>
		private TranslatorFactory Translators { get; set; }
		/// <summary>
		/// Null until SetConfig is called; Initialise throws ConfigInvalid while it is null.
		/// </summary>
		private WarehouseConfig Configuration { get; set; }

		#region ** Constructors **
		/// <summary>
        ///     Creates a new datamanager with our default layout.
        /// </summary>
        public WarehousingLayer()
        {
            // No constructor sets Configuration, so SetConfig must come before Initialise.
            DataManager = new DatasourceManager(Warehousing.CatalogueLocation, Warehousing.CatalogueFileName);
            Translators = new TranslatorFactory();
        }

        /// <summary>
        ///     Creates a new datamanager with the specified catalogue location.
        /// </summary>
        /// <param name="catalogueLocation">Location of the catalogue</param>
        public WarehousingLayer(string catalogueLocation)
        {
            DataManager = new DatasourceManager(catalogueLocation, Warehousing.CatalogueFileName);
            Translators = new TranslatorFactory();
        }

        /// <summary>
        ///     Creates a new datamanager with the specified catalogue path and filename
        /// </summary>
        /// <param name="catalogueLocation">Path for the catalogue</param>
        /// <param name="cataFileName">Name of the Catalogue file</param>
        public WarehousingLayer(string catalogueLocation, string cataFileName)
        {
            DataManager = new DatasourceManager(catalogueLocation, cataFileName);
            Translators = new TranslatorFactory();
        }
		#endregion

		#region ** Public Accessors **

		public IEnumerable<Datasource> Datasources()
		{
			return DataManager.Datasources;
		}

		public IEnumerable<DatasourceConnectionString> ConnectionStrings()
		{
			return DataManager.ConnectionStrings;
		}

		public void SetConfig(WarehouseConfig config)
		{
			Configuration = config;
		}

		/// <summary>
		/// Returns true or throws; there is no path that returns false.
		/// </summary>
		public bool Initialise()
		{
			if (Configuration == null)
				throw new ConfigInvalid();

			// The timeout is applied before validation, because validation is the first step to
			// open connections.
			DataManager.Timeout = Configuration.QueryTimeout;

			// States must be refreshed before ConnectActiveDatabase, since that method picks the
			// active datasource by IsValid and readiness.
			ValidateExistingDatasourcesStates();
			ConnectActiveDatabase();

			Ready.Raise(this);
			return true;
		}

		public bool CreateNewDatasource(string name, DatasourceConnectionString connString)
		{
			Datasource datasource = new Datasource(name);
			DataManager.AddDatasource(datasource);
			// The datasource is re-fetched by name after adding, and the fetched instance is the
			// one that receives the connection string and state.
			datasource = DataManager.GetDatasource(datasource.Name);
			datasource.ConnectionString = connString;
			// Validation connects with the new connection string and raises SchemaResolved,
			// DatasourceBecameReady or DatasourceFailedValidation along the way.
			datasource.State = ValidateDatasourceState(datasource);

			// Only a datasource that validated is persisted with UpdateDatasource and announced
			// through DatasourceAdded; otherwise false is returned.
			if (datasource.IsValid())
			{
				var result = DataManager.UpdateDatasource(datasource);
				DatasourceAdded.Raise(this);
				return result;
			}

			return false;
		}

		public bool CreateNewDatasourceWithConnString(string name, DatasourceConnectionString connString)
		{
			// Fails when a connection string with this name already exists, because
			// AddConnectionString refuses duplicates.
			if (AddConnectionString(connString.Name, connString.ConnectionStringUnEncrypted, connString.Provider))
			{
				// The manager's stored connection string is used from here on, not the caller's
				// object.
				var connectionString = DataManager.GetConnectionString(connString.Name);

				if (CreateNewDatasource(name, connectionString))
				{
					var datasource = DataManager.GetDatasource(name);
					// Fills in date range and size for the new datasource; a failure here only
					// raises ConnectionError and still returns true.
					UpdateDatasourceStats(datasource);

					return true;
				}
			}

			return false;
		}

		public bool CreateActiveNewDatasource(string name, DatasourceConnectionString connString)
		{
			// An existing active datasource is required, and this is checked before anything is
			// added.
			var current = DataManager.GetActiveDatasource();
			if (current == null)
				throw new DatasourceNotValidException("Current active is missing", State.UnReachable);

			if (AddConnectionString(connString.Name, connString.ConnectionStringUnEncrypted, connString.Provider))
			{
				var connectionString = DataManager.GetConnectionString(connString.Name);

				if (CreateNewDatasource(name, connectionString))
				{
					// Only reached when the new datasource validated, because
					// DesignateActiveDatasource rejects invalid ones.
					if (DesignateActiveDatasource(name))
					{
						//Set the old guy to Non-Active
						current.Active = false;
						UpdateDatasourceStats(current);
						return true;
					}
				}
				else
				{
					// Creation failed, so the connection string added just above is removed again
					// and false is returned.
					RemoveConnectionString(connString.Name);
				}
			}

			return false;
		}

		public bool UpdateDatasource(string name, DatasourceConnectionString connString)
		{
			Datasource datasource = DataManager.GetDatasource(name);
			if (datasource == null)
				return false;

			datasource.ConnectionString = connString;
			// The datasource is revalidated against the new connection string before anything is
			// saved.
			datasource.State = ValidateDatasourceState(datasource);

			if (datasource.Active)
			{
				// When the active datasource changes its connection string, the held
				// ActiveDatasource connection is reopened so it uses the new string.
				ConnectActiveDatabase();
			}

			var result = DataManager.UpdateDatasource(datasource);

			return result;
		}

		public bool DesignateActiveDatasource(string name)
		{
			// Captured before the switch so the previous active datasource can be marked inactive
			// and have its stats refreshed afterwards.
			var oldActive = DataManager.GetActiveDatasource();

			Datasource datasource = DataManager.GetDatasource(name);
			if (datasource == null)
				return false;

			// Unknown names and datasources that failed validation are refused with false, and the
			// current active datasource is left unchanged.
			if (!datasource.IsValid())
				return false;

			bool result = DataManager.DesignateActiveDatasource(datasource);

			if (result)
			{
				// Reopens ActiveDatasource so it follows the newly designated datasource.
				ConnectActiveDatabase();
				if (oldActive != null)
				{
					oldActive.Active = false;
					UpdateDatasourceStats(oldActive);
				}
				DatasourceBecameActive.Raise(this);
			}

			return result;
		}

		public bool RemoveDatasource(string name)
		{
			var datasource = DataManager.GetDatasource(name);
			if (datasource == null)
				return false;

			if (datasource.Active)
			{
				// When the active datasource is removed, the first non-active ready datasource is
				// promoted and connected before the removal.
				var nextActive = DataManager.GetNonActiveReadyDatasources().FirstOrDefault();
				if (nextActive == null)
				{
					nextActive = DataManager.GetDefaultDatasource();
				}
				else
				{
					DataManager.DesignateActiveDatasource(nextActive);
					ConnectActiveDatabase();
				}
			}

			//Remove the Datasource and Connectionstring
			var dsRes = DataManager.RemovedDatasource(datasource) && DataManager.RemoveConnectionString(datasource.ConnectionString);
			// The && short-circuits, so the connection string is removed only after the datasource
			// removal succeeded, and the event fires only when both succeeded.
			if (dsRes)
			{
				DatasourceRemoved.Raise(this);
			}

			return dsRes;
		}

		public bool AddConnectionString(string name, string connectionString, string provider)
		{
			// Connection string names are unique; an existing name makes this return false without
			// changes.
			var connection = DataManager.GetConnectionString(name);
			if (connection != null)
				return false;

			connection = new DatasourceConnectionString(name, connectionString, provider);

			return DataManager.AddConnectionString(connection);
		}

		public bool UpdateConnectionString(string name, string connectionString, string provider)
		{
			var connection = DataManager.GetConnectionString(name);
			if (connection == null)
				return false;

			// The existing entry is overwritten in place; an unknown name returns false.
			connection.Name = name;
			connection.ConnectionString = connectionString;
			connection.Provider = provider;

			return DataManager.UpdateConnectionString(connection);
		}

		public bool RemoveConnectionString(string name)
		{
			var connection = DataManager.GetConnectionString(name);
			if (connection == null)
				return false;

			return DataManager.RemoveConnectionString(connection);
		}
		#endregion

		#region ** Data Operations**

		public DataOperations.Results.OperationResult PerformDataOperation(DataOperation operation)
		{
			DataOperations.Results.OperationResult result = new DataOperations.Results.OperationResult();

			// An invalid operation returns without touching any database, and it is the only
			// failure path that passes false as the last argument.
			if (!operation.IsValid())
			{
				return new DataOperations.Results.OperationResult(DataOperations.Results.OperationResultStaus.FailureInOperation, new OperationInvalidException("Data operation is invalid"), false);
			}

			try
			{
				// Resolves DatasourceID 0 to the active datasource and throws
				// DatasourceNotFoundException or DatasourceNotValidException, which the catches
				// below turn into results.
				using (var connection = GetConnectionForOperation(operation))
				{
					using (var transaction = DataManager.StartTrans(connection.Connection))
					{
						int rowId = 0;
						// Commit is reached only when the statement ran without throwing; an
						// exception skips it and the transaction is disposed uncommitted.
						ExecuteDataOperation(connection.Connection, transaction, operation, out rowId);
						// The row id reported by ExecuteNonQuery is written back onto the caller's
						// operation object.
						operation.ReturnedRowId = rowId;
						transaction.Commit();
					}
				}
			}
			catch (DatasourceNotFoundException ex)
			{
				Log.Error("Datasource Not Found Exception: " + ex);
				result = new DataOperations.Results.OperationResult(DataOperations.Results.OperationResultStaus.FailureInOperation, ex, true);
			}
			catch (DatasourceNotValidException ex)
			{
				Log.Error("Datasource Not Valid Exception: " + ex);
				result = new DataOperations.Results.OperationResult(DataOperations.Results.OperationResultStaus.FailureInOperation, ex, true);
			}
			catch (DataAccessException ex)
			{
				Log.Error("Data Access Exception: " + ex);
				result = new DataOperations.Results.OperationResult(DataOperations.Results.OperationResultStaus.FailureInEnviroment, ex, true);
			}
			catch (Exception ex)
			{
				Log.Error("Exception in database query: " + ex);
				result = new DataOperations.Results.OperationResult(DataOperations.Results.OperationResultStaus.FailureInEnviroment, ex, true);
			}

			return result;
		}

		public DataOperations.Results.OperationResult PerformBulkDataOperation(BulkDataOperation bulkOperation)
		{
			DataOperations.Results.OperationResult result = new DataOperations.Results.OperationResult();

			if (!bulkOperation.IsValid())
			{
				return new DataOperations.Results.OperationResult(DataOperations.Results.OperationResultStaus.FailureInOperation, new OperationInvalidException("Bulk data operation is invalid"), false);
			}

			try
			{
				using (var connection = GetConnectionForOperation(bulkOperation))
				{
					// Every row shares one transaction, so a throw on any row skips Commit and
					// leaves all the rows uncommitted.
					using (var transaction = DataManager.StartTrans(connection.Connection))
					{
						foreach (var operation in bulkOperation.Parameters)
						{
							int rowId = 0;
							// Each parameter set becomes its own DataOperation against the bulk
							// table and datasource.
							var operationDo = new DataOperation(bulkOperation.Table, operation, bulkOperation.DatasourceID);
							ExecuteDataOperation(connection.Connection, transaction, operationDo, out rowId);
							// Ids are appended in parameter order; after a failure the list can
							// still hold ids from rows that ran before it.
							bulkOperation.ReturnedRowIds.Add(rowId);
						}
						transaction.Commit();
					}
				}				
			}
			catch (DatasourceNotFoundException ex)
			{
				result = new DataOperations.Results.OperationResult(DataOperations.Results.OperationResultStaus.FailureInOperation, ex, true);
			}
			catch (DatasourceNotValidException ex)
			{
				result = new DataOperations.Results.OperationResult(DataOperations.Results.OperationResultStaus.FailureInOperation, ex, true);
			}
			catch (DataAccessException ex)
			{
				result = new DataOperations.Results.OperationResult(DataOperations.Results.OperationResultStaus.FailureInEnviroment, ex, true);
			}

			return result;
		}

		public bool PerformUpdateDatasourceStats(string name)
		{
			Datasource datasource = DataManager.GetDatasource(name);
			if (datasource == null)
				return false;

			// Returns true whenever the datasource exists, even if the refresh failed and only
			// raised ConnectionError.
			UpdateDatasourceStats(datasource);

			return true;
		}

		public IQueryResult PerformSimpleQuery(RawQueryOperation query)
		{
			// Which datasources take part depends on the query mode; see GetDatasourcesForQuery.
			List<Datasource> datasources = GetDatasourcesForQuery(query);

			return PerformQuery(query, datasources);
		}

		public virtual DataOperations.Expiry.ExpiryResult PerformExpiry(DataOperations.Expiry.PerformExpiryOperation expiry)
		{
			object resultLock = new object();
			var result = new DataOperations.Expiry.ExpiryResult();

			result.Tables = expiry.Tables;

			// Runs on every catalogued datasource whatever its State. Each datasource adds exactly
			// one Completed or OperationFailed entry. The lambdas run concurrently, so the total
			// and the list are changed only under resultLock. For example, three datasources that
			// delete 5 rows, delete 0 rows and throw give RowsDeleted 5 and three entries, one of
			// them a failure.
			Parallel.ForEach(Datasources(), datasource =>
			{
				try
				{
					int rowsDeleted;
					using (var conn = DataManager.GetConnectionForDatasource(datasource))
					{
						rowsDeleted = conn.Execute(expiry.GetSql());
					}

					lock (resultLock)
					{
						result.RowsDeleted += rowsDeleted;
						// Entries are added in completion order, not catalogue order.
						result.Results.Add(new DataOperations.Expiry.IndividualExpiryResult()
						{
							ResultStatus = DataOperations.Expiry.ExpiryOpResult.Completed,
							DatabaseName = datasource.Name
						});
					}
				}
				catch (DataAccessException ex)
				{
					Log.Debug("Data Exception: " + ex);
					lock (resultLock)
					{
						result.Results.Add(new DataOperations.Expiry.IndividualExpiryResult()
						{
							ResultStatus = DataOperations.Expiry.ExpiryOpResult.OperationFailed,
							Failure = ex,
							DatabaseName = datasource.Name
						});
					}
				}
				catch (Exception ex)
				{
					Log.Debug("Non-database Exception: " + ex);
					lock (resultLock)
					{
						result.Results.Add(new DataOperations.Expiry.IndividualExpiryResult()
						{
							ResultStatus = DataOperations.Expiry.ExpiryOpResult.OperationFailed,
							Failure = ex,
							DatabaseName = datasource.Name
						});
					}
				}
			});

			return result;
		}

		public virtual DataOperations.Vacuum.VacuumResult PerformVacuum(DataOperations.Vacuum.PerformVacuumOperation operation)
		{
			object resultLock = new object();
			var result = new DataOperations.Vacuum.VacuumResult();
		
			// Follows the same per-datasource pattern as PerformExpiry but counts no rows.
			Parallel.ForEach(Datasources(), datasource =>
			{
				try
				{
					using (var conn = DataManager.GetConnectionForDatasource(datasource))
					{
						conn.Execute(operation.GetSql());
					}
				
					lock (resultLock)
					{
						result.Results.Add(new DataOperations.Vacuum.IndividualVacuumResult()
						{
							ResultStatus = DataOperations.Vacuum.VacuumOpResult.Completed,
							DatabaseName = datasource.Name
						});
					}
				}
				catch (DataAccessException ex)
				{
					Log.Debug("Data Exception: " + ex);
					lock (resultLock)
					{
						result.Results.Add(new DataOperations.Vacuum.IndividualVacuumResult()
						{
							ResultStatus = DataOperations.Vacuum.VacuumOpResult.OperationFailed,
							Failure = ex,
							DatabaseName = datasource.Name
						});
					}
				}
				catch (Exception ex)
				{
					Log.Debug("Non-database Exception: " + ex);
					lock (resultLock)
					{
						result.Results.Add(new DataOperations.Vacuum.IndividualVacuumResult()
						{
							ResultStatus = DataOperations.Vacuum.VacuumOpResult.OperationFailed,
							Failure = ex,
							DatabaseName = datasource.Name
						});
					}
				}
			});

			// Relaunch active database connection after vacuum completes
			DisconnectActiveDatabase();
			ConnectActiveDatabase();

			return result;
		}

		public IQueryResult PerformComplexQuery(ComplexQueryOperation query)
		{
			// An unknown procedure name or an invalid procedure yields a validation failure
			// without any datasource being queried.
			if (!ComplexQueryStore.TryGetProcedure(query.Command, out var complexQuery) || !complexQuery.IsValid())
				return QueryResult.CreateValidationFailure();

			List<Datasource> datasources = GetDatasourcesForQuery(query);

			return PerformComplexQuery(query, complexQuery, datasources);
		}

		public DataOperations.BackupResult PerformDataBackup(DataOperations.PerformBackupOperation backup)
		{
			LogNullConnectionStrings();
			// Get all datasources that are using a file connection string
			var datasources = DataManager.Datasources.Where(x => x?.ConnectionString?.Provider == "SQLite").ToList();

			if (!datasources.Any())
			{
				return new DataOperations.BackupResult(DataOperations.BackupOpResult.NoEligibleDatasources);
			}

			// When the active datasource is a SQLite file, its held connection is closed during
			// archiving and reopened afterwards.
			bool wasActiveSQLite = DataManager.GetDatasource(ActiveDatasource.DatasourceId).ConnectionString.Provider == "SQLite";

			var paths = new List<string>();
			var unresolveable = new List<string>();

			// Extra paths from the request are archived together with the database files.
			paths.AddRange(backup.AdditionalPaths);

			foreach (var datasource in datasources)
			{
				if (datasource.IsValid())
				{
					// The database file path comes from the connection string's "Data Source"
					// property.
					string dbFilename = datasource.ConnectionString.GetPropertyValue<string>("Data Source");
					paths.Add(dbFilename);
				}
				else
				{
					// Invalid datasources are left out of the archive and reported by name
					// instead.
					unresolveable.Add(datasource.Name);
				}
			}

			if (wasActiveSQLite)
			{
				DisconnectActiveDatabase();
			}

			var result = new DataOperations.BackupResult(DataOperations.BackupOpResult.Completed);

			ArchiveResult compressOp = ZipArchiveDataCompressor.CreateZipArchive(backup.BackupPath, paths);

			switch (compressOp.Result)
			{
				case CompressionResult.TargetAlreadyExists:
					result.ResultStatus = DataOperations.BackupOpResult.TargetAlreadyExists;
					break;
				case CompressionResult.NoSpaceAtTarget:
					result.ResultStatus = DataOperations.BackupOpResult.NoSpaceAtTarget;
					break;
				case CompressionResult.Complete:
					result.ResultStatus = DataOperations.BackupOpResult.Completed;
					break;
				default:
					result.ResultStatus = DataOperations.BackupOpResult.OperationFailed;
					break;
			}

			// For example, Complete with one unresolvable datasource becomes
			// CompletedWithWarnings, and Failure lists that name; in all other cases the
			// compressor's own Failure is passed through.
			if (result.ResultStatus == DataOperations.BackupOpResult.Completed && unresolveable.Count() > 0)
			{
				result.ResultStatus = DataOperations.BackupOpResult.CompletedWithWarnings;
				result.Failure = new BackupDatasourcesNotValid(unresolveable);
			}
			else
			{
				result.Failure = compressOp.Failure;
			}

			result.ElapsedTimeMS = compressOp.OperationTimeMS;

			if (wasActiveSQLite)
			{
				ConnectActiveDatabase();
			}

			return result;
		}

		private void LogNullConnectionStrings()
		{
			// x is object skips null entries, so only real datasources lacking a connection string
			// are listed.
			var nullDatasources = DataManager.Datasources.Where(x => x is object && x.ConnectionString == null).ToList();
			if (nullDatasources.Any())
			{
				Log.WarnFormat($"PerformDataBackup - the following sources contained null connection strings:\r\n " +
				               $"{string.Join("\r\n", nullDatasources.Select(d => d.ToString()))}");
			}
		}
		#endregion

		#region ** Query Access **

		private IQueryResult PerformQuery(IQuery query, IEnumerable<Datasource> datasources)
		{
			QueryResult qResult = new QueryResult();
			List<object> results = new List<object>();

			PerformanceSection stats;
			using (stats = new PerformanceSection(query.EnableStatReporting))
			{
				// Each datasource is queried on its own connection in parallel. A datasource
				// returning zero rows is recorded as neither a complete nor a failed responder.
				Parallel.ForEach(datasources, (datasource) =>
				{
					try
					{
						using (var conn = DataManager.GetConnectionForDatasource(datasource))
						{
							var res = DataManager.ExecuteQuery(conn, query.BindingType, query.Command, query.Params);
							if (res.Count() != 0)
							{
								//If dynamic datasources is selected, ensure the objects know where their from
								if (res.First() is IQueryMapping)
								{
									foreach (var item in res)
									{
										(item as IQueryMapping).DatasourceID = datasource.Id;
									}
								}

								// The lock on results also guards qResult, because both are
								// written from concurrent iterations.
								lock (results)
								{
									results.AddRange(res);
									qResult.AddCompleteResponder(datasource.Id);
								}
							}
						}
					}
					catch (DataAccessException ex)
					{
						// The DataAccessException's inner exception is recorded, not the wrapper.
						// Other exception types are not caught here and surface from
						// Parallel.ForEach as an AggregateException.
						lock (results)
						{
							qResult.AddFailedResponder(datasource.Id, ex.InnerException);
						}
					}
				});
			}

			// Read after the using block ends, so the elapsed time covers the whole parallel
			// fan-out.
			qResult.ExecutionTimeMS = stats.ElapsedMilliseconds();
			qResult.Results = results;
			qResult.Update();

			return qResult;
		}

		private IQueryResult PerformComplexQuery(IQuery query, ComplexQuery complexQuery, IEnumerable<Datasource> datasources)
		{
			QueryResult qResult = new QueryResult();
			List<object> results = new List<object>();

			Log.InfoFormat($"Performing Complex Query: {complexQuery.QueryProcedureName}");

			PerformanceSection stats;
			using (stats = new PerformanceSection(query.EnableStatReporting))
			{
				Parallel.ForEach(datasources, (datasource) =>
				{
					try
					{
						using (var conn = DataManager.GetConnectionForDatasource(datasource))
						{
							// The same procedure can have a different command text for each
							// provider, so the text is chosen per datasource.
							var command = complexQuery.GetCommand(datasource.ConnectionString.Provider);

							var res = DataManager.ExecuteQuery(conn, query.BindingType, command, query.Params);
							if (res.Count() != 0)
							{
								//If dynamic datasources is selected, ensure the objects know where their from
								if (res.First() is IQueryMapping)
								{
									foreach (var item in res)
									{
										(item as IQueryMapping).DatasourceID = datasource.Id;
									}
								}

								lock (results)
								{
									results.AddRange(res);
									qResult.AddCompleteResponder(datasource.Id);
								}
							}
						}
					}
					catch (DataAccessException ex)
					{
						lock (results)
						{
							qResult.AddFailedResponder(datasource.Id, ex.InnerException);
						}
					}
				});
			}

			qResult.ExecutionTimeMS = stats.ElapsedMilliseconds();
			qResult.Results = results;
			qResult.Update();

			return qResult;
		}

		private List<Datasource> GetDatasourcesForQuery(IQuery query)
		{
			var datasources = new List<Datasource>();

			// In dynamic mode the active datasource always comes first and is added without a
			// validity check. After it come the valid datasources from GetDatasourcesInRange, with
			// the active one skipped so it is not queried twice. For example, active id 1 and a
			// range returning 1, 2 and an invalid 3 give [1, 2].
			if (query.UseDynamicDatasources())
			{
				Datasource nextDatasource = DataManager.GetActiveDatasource();

				datasources.Add(nextDatasource);

				var nextDatasources = DataManager.GetDatasourcesInRange(query.Start, query.End);

				foreach (var ds in nextDatasources)
				{
					if (!ds.IsValid())
						continue;

					if (ds.Id != nextDatasource.Id)
					{
						datasources.Add(ds);
					}
				}
			}
			else
			{
				// In explicit mode, unknown or invalid ids are skipped silently, so the result can
				// be empty.
				foreach (var dsId in query.Datasources)
				{
					var ds = DataManager.GetDatasource(dsId);
					if (ds == null || !ds.IsValid())
						continue;

					datasources.Add(ds);
				}
			}

			return datasources;
		}
		#endregion

		#region ** Inner Logic **

		private DatasourceConnection GetConnectionForOperation(IDataOperation operation)
		{
			bool isManaged = false;
			int datasourceId = operation.DatasourceID;

			// DatasourceID 0 means "use the active datasource".
			if (datasourceId == 0)
			{
				datasourceId = ActiveDatasource.DatasourceId;
			}

			var datasource = DataManager.GetDatasource(datasourceId);
			if (datasource == null)
			{
				throw new DatasourceNotFoundException(datasourceId);
			}

			if (!datasource.IsValid())
			{
				throw new DatasourceNotValidException(datasource.Name, datasource.State);
			}

			var connection = DataManager.GetConnectionForDatasource(datasource);
			isManaged = true;
			// A connection that did not open is reported as an unreachable datasource.
			if (!connection.IsOpen())
			{
				throw new DatasourceNotValidException(datasourceId, State.UnReachable);
			}

			return new DatasourceConnection(connection, isManaged);
		}

		private bool ExecuteDataOperation(System.Data.IDbConnection conn, System.Data.IDbTransaction trans, DataOperation operation, out int rowId)
		{
			return DataManager.ExecuteNonQuery(conn, trans, operation.GetCommandString(), out rowId, (IDictionary<string, object>)operation.Parameters);
		}

		private void ConnectActiveDatabase()
		{
			var activeDatabase = DataManager.GetActiveDatasource();

			//Is the active not ready, or null? (Configuration may have removed)
			if (activeDatabase == null || !activeDatabase.IsValid())
			{
				//See if there is something that is ready in our datasources
				activeDatabase = DataManager.GetReadyDatasources().FirstOrDefault();
				if (activeDatabase == null)
				{
					//nothing else found, default...
					activeDatabase = DataManager.GetDefaultDatasource();
				}
			}

			if (ActiveDatasource != null)
			{
				// The previous connection is disposed before a new one replaces it.
				ActiveDatasource.Dispose();
			}

			ActiveDatasource = new ActiveConnection(DataManager.GetConnectionForDatasource(activeDatabase), activeDatabase.Id);
			// Recording the choice with the manager keeps the catalogue's active flag in step with
			// ActiveDatasource.
			DataManager.DesignateActiveDatasource(activeDatabase);
		}

		public void DisconnectActiveDatabase()
		{
			// The reference stays set after disposal, so ActiveDatasource.DatasourceId can still
			// be read until ConnectActiveDatabase replaces it.
			if (ActiveDatasource != null)
			{
				ActiveDatasource.Dispose();
			}
		}

		private void ValidateExistingDatasourcesStates()
		{
			// Live updates are switched off around the parallel pass that revalidates and saves
			// every datasource, and switched back on afterwards.
			DataManager.SetUpdateLive(false);
			Parallel.ForEach(DataManager.Datasources, (datasource) =>
			{
				datasource.State = ValidateDatasourceState(datasource);
				DataManager.UpdateDatasource(datasource);
			});
			DataManager.SetUpdateLive(true);
		}

		private State ValidateDatasourceState(Datasource datasource)
		{
			// Ready is returned only when every check below passes without throwing.
			State result = State.Ready;

			try
			{
				using (var conn = DataManager.GetConnectionForDatasource(datasource))
				{
					var translator = Translators.GetTranslator(datasource.ConnectionString.Provider);

					// If we need strict integrity checking, perform it before anything else takes place
					if (Configuration.UseStrictIntegrityCheck && !translator.VerfiyIntegrity(conn))
						throw new ProviderCorruptionException("Underlying provider corruption, cannot continue");

					translator.SetConnection(conn);

					if (!translator.HasCorrectPermissions())
						throw new InvalidPermissionsException("Required permissions are not avaliable for connection");

					//If the database is emtpy, we can take ownership of it - stamp this database with our hash
					var empty = translator.Schema.IsEmpty();
					// An empty database can be claimed by this server. A non-empty one must hold
					// the metadata table with an owner entry that matches OwnerHash.
					if (!empty)
					{
						//Not empty, if it has correct meta table - validate ownership, if not then error
						if (translator.Schema.ContainsTable(Warehousing.MetaDataTable))
						{
							if (!ValidateDatasourceOwner(conn))
								throw new TargetDatabaseNotOwnedByServer("Target database not owned by this server");
						}
						else
						{
							throw new TargetDatabaseNotSuitableException("Target database is not empty and does not contain meta database collection");
						}
					}

					//if we are not identical, correct the schema if we are allowed to
					if (!Configuration.SpecifiedSchema.Equals(translator.Schema))
					{
						if (!translator.ResolveSchemaToNewSchema(Configuration.SpecifiedSchema))
							throw new SchemaResolutionException("Schema could not be resolved automatically, datasource will be offline");

						//Fire an event for when we needed to resolve the chema
						SchemaResolved.Raise(this, new DatasourceEventArgs(datasource.Name));
					}

					//If we were empty, we can now update the database
					if (empty)
					{
						// The ownership stamp is written only after schema resolution succeeded,
						// so a failed resolution leaves an empty database unstamped.
						AddMetaOwner(conn);
					}

					//Raise the Event that the datasource is now ready
					DatasourceBecameReady.Raise(this, new DatasourceEventArgs(datasource.Name));
				}
			}
			catch (TargetDatabaseNotOwnedByServer ex)
			{
				result = State.TargetCreatedByDifferentServer;
				DatasourceFailedValidation.Raise(this, new DatasourceValidationFailureEventArgs(datasource.Name, ex));
			}
			catch (ProviderCorruptionException ex)
			{
				result = State.ProviderIsCorrupt;
				DatasourceFailedValidation.Raise(this, new DatasourceValidationFailureEventArgs(datasource.Name, ex));
			}
			catch (TargetDatabaseNotSuitableException ex)
			{
				result = State.TargetSchemaNotSuitable;
				DatasourceFailedValidation.Raise(this, new DatasourceValidationFailureEventArgs(datasource.Name, ex));
			}
			catch (InvalidPermissionsException ex)
			{
				result = State.RequirePermissionsNotSpecified;
				DatasourceFailedValidation.Raise(this, new DatasourceValidationFailureEventArgs(datasource.Name, ex));
			}
			catch (InterfaceNotFoundException ex)
			{
				result = State.InvalidConnectionString;
				DatasourceFailedValidation.Raise(this, new DatasourceValidationFailureEventArgs(datasource.Name, ex));
			}
			catch (SchemaResolutionException ex)
			{
				result = State.SchemaCorrupt;
				DatasourceFailedValidation.Raise(this, new DatasourceValidationFailureEventArgs(datasource.Name, ex));
			}
			catch (ConnectionStringNotFoundException ex)
			{
				result = State.NoConnectionString;
				DatasourceFailedValidation.Raise(this, new DatasourceValidationFailureEventArgs(datasource.Name, ex));
			}
			catch (DataAccessException ex)
			{
				result = State.UnReachable;
				DatasourceFailedValidation.Raise(this, new DatasourceValidationFailureEventArgs(datasource.Name, ex));
			}

			return result;
		}

		private bool ValidateDatasourceOwner(System.Data.IDbConnection conn)
		{
			// Returns true on the first OwningSystem row whose value equals OwnerHash, and false
			// when there is no such row or no rows at all.
			foreach (var meta in ((SQLRepository)DataManager).ExecuteQuery<DatasourceMeta>(conn, DataSourceQueries.GetMetaForDatasource, null))
			{
				//has meta, if correct key/value then is OK
				if (meta.Key == MetaDataKey.OwningSystem && meta.Value == Configuration.OwnerHash)
					return true;
			}

			return false;
		}

		private void AddMetaOwner(System.Data.IDbConnection conn)
		{
			int rows = 0;
			// Stamps the database as owned by this server so ValidateDatasourceOwner accepts it
			// next time.
			DatasourceMeta meta = new DatasourceMeta(MetaDataKey.OwningSystem, Configuration.OwnerHash);
			DataManager.ExecuteNonQuery(conn, DataSourceQueries.InsertMetaData, out rows, new { Key = meta.Key, Value = meta.Value });
		}

		private void UpdateDatasourceStats(Datasource datasource)
		{
			try
			{
				using (var conn = DataManager.GetConnectionForDatasource(datasource))
				{
					var translator = Translators.GetTranslator(datasource.ConnectionString.Provider);
					translator.SetConnection(conn);

					// These sentinels stay unchanged when no row has ranges, leaving
					// StartingDateRange at DateTime.MaxValue and EndingDateRange at
					// DateTime.MinValue.
					var minRange = DateTime.MaxValue;
					var maxRange = DateTime.MinValue;
					var subQueryString = new List<string>();

					// One min/max subquery is built per table that has the date column, and the
					// subqueries are joined with UNION. For example, tables A and B give "q(A)
					// UNION q(B)".
					foreach (var table in translator.Schema.Tables.Values)
					{
						if (table.ContainsColumn(Warehousing.DateFieldColumn))
						{
							subQueryString.Add(string.Format(WarehousingQueries.GetDateTimeMinMax, Warehousing.DateFieldColumn, table.Name));
						}
					}
					var query = string.Join(" UNION ", subQueryString.ToArray());

					foreach (var res in ((SQLRepository)DataManager).ExecuteQuery<MinMaxResult>(conn, query, null))
					{
						if (res.HasRanges())
						{
							if (res.MinRange < minRange)
								minRange = res.MinRange;

							if (res.MaxRange > maxRange)
								maxRange = res.MaxRange;
						}
					}

					datasource.EndingDateRange = maxRange;
					datasource.StartingDateRange = minRange;
					// The translator's size is divided by 1024 and truncated; for example, 2560
					// gives 2.
					datasource.SizeInMb = (int)(translator.GetDatabaseSize() / 1024);

					DataManager.UpdateDatasource(datasource);
				} //USING: Datamanager.GetConnection
			}
			catch (DataAccessException)
			{
				// Only DataAccessException is turned into an event; the datasource keeps its
				// previous stats.
				ConnectionError.Raise(this, new DatasourceEventArgs(datasource.Name));
			}
		}

		private void AddMetaDataToDatasource(Datasource datasource, DatasourceMeta meta)
		{
			try
			{
				// Inserts one key/value metadata row; a connection failure is reported through
				// ConnectionError instead of being thrown.
				using (var connection = DataManager.GetConnectionForDatasource(datasource))
				{
					int rows = 0;
					DataManager.ExecuteNonQuery(connection, DataSourceQueries.InsertMetaData, out rows, new { Key = meta.Key, Value = meta.Value });
				}
			}
			catch (DataAccessException)
			{
				ConnectionError.Raise(this, new DatasourceEventArgs(datasource.Name));
			}
		}
		#endregion
	}
}
