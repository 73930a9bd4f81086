using Dapper;
using DataAccessLayer;
using DataAccessLayer.Attributes;
using DataAccessLayer.Backup;
using DataAccessLayer.Models.Datasources;
using DataAccessLayer.Models.Queries;
using DataAccessLayer.Models.QueueObjects;
using DataAccessLayer.Models.QueueObjects.DataManipulation;
using DataAccessLayer.Models.QueueObjects.DataOperations;
using DataAccessLayer.Models.QueueObjects.DataOperations.Expiry;
using DataAccessLayer.Models.QueueObjects.DataOperations.Vacuum;
using DataAccessLayer.Models.QueueObjects.QueryOperations;
using DataAccessLayer.Models.SchemaParser;
using DataAccessLayer.Models.Upgrades;
using DataAccessLayer.Queries.CommandBuilder.Conditions;
using DataAccessLayer.Queries.ComplexQueries;
using DataAccessLayer.Repository;
using DataAccessLayer.Upgrading;
using DataAccessLayer.Warehousing;
using DataAccessLayer.Warehousing.Datasources;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO.Compression;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Threading;
using Xunit;

namespace Product.Tests.Data
{
    [Name("CommonFieldsLogs")]
    public class CommonTable : IIDTable, ISchemaLogTable
    {
        public int ID { get; set; }
        public DateTime DateOfRecord { get; set; }
    }

    [Name("WebsiteLogs")]
    public class WebsiteTable : IIDTable, ISchemaLogTable
    {
        public int ID { get; set; }
        public DateTime DateOfRecord { get; set; }
        [Index(false)]
        public string User { get; set; }
        public string Url { get; set; }
        [ForeignKey("CommonFieldsLogs", "ID")]
        public int CommonID { get; set; }
    }

    public sealed class DalFixture : IDisposable
    {
        public string Folder { get; } = Path.Combine(Path.GetTempPath(), "dal_" + Guid.NewGuid().ToString("N"));
        public AccessLayer Layer { get; }

        public DalFixture(string owner = "owner-1")
        {
            Directory.CreateDirectory(Folder);
            Layer = new AccessLayer(Folder + Path.DirectorySeparatorChar);
            Layer.SetWarehousingConfig(Config(owner));
            Layer.Startup();
        }

        public static WarehouseConfig Config(string owner)
        {
            var parser = new SchemaParser();
            parser.ParseTables(new ITableObject[] { new CommonTable(), new WebsiteTable() });
            var config = new WarehouseConfig { OwnerHash = owner };
            config.SetSchema(parser.Schema);
            return config;
        }

        public string Shard(string name) => $"Data Source={Path.Combine(Folder, name)};Version=3";

        public string DefaultShard => Shard("Default.sqlite");

        public static SQLiteConnection Open(string connectionString)
        {
            var conn = new SQLiteConnection(connectionString);
            conn.Open();
            return conn;
        }

        /// <summary>Queues an operation and waits until the layer has processed it</summary>
        public void Run(IQueueObject op)
        {
            using (var done = new ManualResetEventSlim())
            {
                EventHandler<DataAccessLayer.EventArgs.ObjectQueueEventArgs> handler = (s, e) => done.Set();
                Layer.ObjectProcessed += handler;
                Layer.QueueOperation(op);
                Assert.True(done.Wait(20000));
                Layer.ObjectProcessed -= handler;
            }
        }

        public void Dispose()
        {
            Layer.Shutdown();
            SQLiteConnection.ClearAllPools();
            try { Directory.Delete(Folder, true); } catch (IOException) { }
        }
    }

    public class DataAccessLayerTests
    {
        [Fact]
        public void Startup_CreatesCatalogueWithDefaultDatasource_AndManagesDatasources()
        {
            using (var f = new DalFixture())
            {
                Assert.True(File.Exists(Path.Combine(f.Folder, "cata.logs")));
                var def = Assert.Single(f.Layer.Datasources);
                Assert.Equal("Default", def.Name);
                Assert.True(def.Active);
                Assert.Equal(State.Ready, def.State);
                Assert.Equal(Path.Combine(f.Folder, "Default.sqlite"), def.ConnectionString.GetPropertyValue<string>("Data Source"));

                f.Run(new AddDatasourceOperation { Name = "Second", ConnectionString = new DatasourceConnectionString("SecondConn", f.Shard("Second.sqlite"), "SQLite") });
                var second = f.Layer.Datasources.Single(x => x.Name == "Second");
                Assert.Equal(State.Ready, second.State);
                Assert.Equal("SecondConn", second.ConnectionString.Name);

                f.Run(new DesignateActiveDatasourceOperation { ActiveDatasource = "Second" });
                Assert.Equal("Second", f.Layer.Datasources.Single(x => x.Active).Name);

                f.Run(new AddDatasourceOperation { Name = "Third", ConnectionString = new DatasourceConnectionString("ThirdConn", f.Shard("Third.sqlite"), "SQLite") });
                f.Run(new AddConnectionStringOperation { Name = "Spare", ConnectionString = f.Shard("Spare.sqlite"), ProviderName = "SQLite" });
                f.Run(new UpdateConnectionStringOperation { Name = "Spare", ConnectionString = f.Shard("Spare2.sqlite"), ProviderName = "SQLite" });
                Assert.EndsWith("Spare2.sqlite;Version=3", f.Layer.ConnectionStrings.Single(x => x.Name == "Spare").ConnectionString);
                f.Run(new UpdateDatasourceOperation { Name = "Third", ConnectionString = f.Layer.ConnectionStrings.Single(x => x.Name == "Spare") });
                Assert.Equal("Spare", f.Layer.Datasources.Single(x => x.Name == "Third").ConnectionString.Name);
                Assert.True(File.Exists(Path.Combine(f.Folder, "Spare2.sqlite")));

                f.Run(new RemoveConnectionStringOperation { Name = "Spare" });
                Assert.DoesNotContain(f.Layer.ConnectionStrings, x => x.Name == "Spare");
                var third = f.Layer.Datasources.Single(x => x.Name == "Third");
                Assert.Null(third.ConnectionString);
                Assert.Equal(State.NoConnectionString, third.State);

                f.Run(new RemoveDatasourceOperation { Name = "Second" });
                Assert.Equal(new[] { "Default", "Third" }, f.Layer.Datasources.Select(x => x.Name));
                Assert.Equal("Default", f.Layer.Datasources.Single(x => x.Active).Name);
            }
        }

        [Fact]
        public void Initialise_BringsShardSchemaInLine_AndRefusesShardOfAnotherOwner()
        {
            using (var f = new DalFixture())
            {
                f.Layer.Shutdown();
                using (var c = DalFixture.Open(f.DefaultShard))
                {
                    Assert.Equal("owner-1", c.ExecuteScalar<string>("SELECT Value FROM WHL_Meta WHERE MetaKey = @key", new { key = MetaDataKey.OwningSystem }));
                    // an older layout: no Url column, a Legacy column, no index on User
                    c.Execute("DROP TABLE WebsiteLogs; CREATE TABLE WebsiteLogs (ID INTEGER PRIMARY KEY, DateOfRecord DATETIME, User TEXT, Legacy TEXT, CommonID INTEGER); INSERT INTO WebsiteLogs (User, Legacy) VALUES ('ann', 'x')");
                }

                var again = new AccessLayer(f.Folder + Path.DirectorySeparatorChar);
                again.SetWarehousingConfig(DalFixture.Config("owner-1"));
                again.Startup();
                Assert.Equal(State.Ready, again.Datasources.Single().State);
                again.Shutdown();
                using (var c = DalFixture.Open(f.DefaultShard))
                {
                    Assert.Equal(new[] { "ID", "DateOfRecord", "User", "CommonID", "Url" }, c.Query<string>("SELECT name FROM pragma_table_info('WebsiteLogs')"));
                    Assert.Equal(1, c.ExecuteScalar<int>("SELECT pk FROM pragma_table_info('WebsiteLogs') WHERE name = 'ID'"));
                    Assert.Equal("ann", c.ExecuteScalar<string>("SELECT User FROM WebsiteLogs"));
                    Assert.Equal("IX_WebsiteLogs_User", c.ExecuteScalar<string>("SELECT name FROM sqlite_master WHERE type = 'index' AND tbl_name = 'WebsiteLogs'"));
                    Assert.Equal("CommonFieldsLogs", c.ExecuteScalar<string>("SELECT \"table\" FROM pragma_foreign_key_list('WebsiteLogs')"));
                }

                var failures = new List<string>();
                var stranger = new AccessLayer(f.Folder + Path.DirectorySeparatorChar);
                stranger.DatasourceFailedValidation += (s, e) => failures.Add(e.DatasourceName);
                stranger.SetWarehousingConfig(DalFixture.Config("owner-2"));
                stranger.Startup();
                stranger.Shutdown();
                Assert.Equal(new[] { "Default" }, failures);
                Assert.Equal(State.TargetCreatedByDifferentServer, stranger.Datasources.Single().State);
            }
        }

        public class WebsiteRow : IRepositoryItem
        {
            public int ID { get; set; }
            public string User { get; set; }
            public string Url { get; set; }
        }

        public class UserCount
        {
            public string User { get; set; }
            public long Visits { get; set; }
        }

        private class WebsiteRepository : Repository<WebsiteRow>
        {
            private readonly string connectionString;
            public WebsiteRepository(string connectionString) : base("WebsiteLogs") { this.connectionString = connectionString; }
            public override IDbConnection Connection() => new SQLiteConnection(connectionString);
        }

        private static IQueryResult Query(DalFixture f, IQuery query)
        {
            IQueryResult result = null;
            query.QueryCallback = r => result = r;
            f.Run((IQueueObject)query);
            return result;
        }

        [Fact]
        public void QueuedWritesAndReads_AndRepositoryCrud()
        {
            using (var f = new DalFixture())
            {
                var common = new DataOperation("CommonFieldsLogs", new Dictionary<string, object> { ["DateOfRecord"] = DateTime.UtcNow });
                int commonId = 0;
                common.DataOperationCallback = r => commonId = r.ReturnedRowId;
                f.Run(common);
                Assert.Equal(1, commonId);

                var bulk = new BulkDataOperation { Table = "WebsiteLogs" };
                foreach (var user in new[] { "ann", "bob", "bob" })
                    bulk.AddParameterSet(new Dictionary<string, object> { ["DateOfRecord"] = DateTime.UtcNow, ["User"] = user, ["Url"] = "http://" + user, ["CommonID"] = commonId });
                f.Run(bulk);
                Assert.Equal(new[] { 1, 2, 3 }, bulk.ReturnedRowIds);

                var simple = new SimpleQueryOperation("WebsiteLogs") { BindingType = typeof(WebsiteRow), Params = new { User = "bob" } };
                simple.Fields.AddField("ID");
                simple.Fields.AddField("Url");
                simple.Conditions.AddParameter("User", EqualityOperator.Equals);
                var rows = Query(f, simple);
                Assert.Equal(QueryResultState.Complete, rows.OverallResult);
                Assert.Equal(new[] { 2, 3 }, rows.Results.Cast<WebsiteRow>().Select(x => x.ID).OrderBy(x => x));

                var complex = new ComplexQuery("VisitsPerUser");
                complex.AddGenericCommand("SELECT User, COUNT(*) AS Visits FROM WebsiteLogs GROUP BY User ORDER BY User");
                ComplexQueryStore.AddProcedure(complex);
                var counts = Query(f, new ComplexQueryOperation("VisitsPerUser") { BindingType = typeof(UserCount) });
                Assert.Equal(new[] { "ann:1", "bob:2" }, counts.Results.Cast<UserCount>().Select(x => x.User + ":" + x.Visits));
                Assert.Equal(QueryResultState.FailedWithValidationError, Query(f, new ComplexQueryOperation("NoSuchProcedure")).OverallResult);

                var repo = new WebsiteRepository(f.DefaultShard);
                int id = repo.Add(new WebsiteRow { User = "cat", Url = "http://cat" });
                Assert.Equal(4, id);
                repo.Update(new WebsiteRow { ID = id, User = "cat", Url = "http://cat/2" });
                Assert.Equal("http://cat/2", repo.FindByID(id).Url);
                var found = new SimpleQueryOperation { Params = new { User = "cat" } };
                found.Conditions.AddParameter("User", EqualityOperator.Equals);
                Assert.Equal(id, repo.Find(found).Single().ID);
                repo.Remove(repo.FindByID(id));
                Assert.Null(repo.FindByID(id));
                Assert.Equal(3, repo.FindAll().Count());
            }
        }

        [Fact]
        public void LogViewerQueryWithoutConditions_OverNamedDatasources_SkipsUnknownOnes()
        {
            using (var f = new DalFixture())
            {
                using (var c = DalFixture.Open(f.DefaultShard))
                    c.Execute("INSERT INTO WebsiteLogs (DateOfRecord, User, CommonID) VALUES (@now, 'ann', 1)", new { now = DateTime.UtcNow });
                var query = new SimpleQueryOperation("WebsiteLogs") { BindingType = typeof(WebsiteRow), Datasources = new[] { f.Layer.Datasources.Single().Id, 99 } };
                query.Fields.AddField("ID");
                query.Fields.AddField("User");
                query.Outputs.AddField("ID");
                query.Outputs.AddField("User");
                var result = Query(f, query);
                Assert.Equal(QueryResultState.Complete, result.OverallResult);
                Assert.Equal("ann", result.Results.Cast<WebsiteRow>().Single().User);
            }
        }

        [Fact]
        public void FailedDataOperation_IsReported_AndRetriedLater()
        {
            using (var f = new DalFixture())
            {
                var failures = new List<ObjectTypes>();
                f.Layer.OperationFailed += (s, e) => failures.Add(e.OperationType);
                int returned = -1;
                var op = new DataOperation("NoSuchTable", new Dictionary<string, object> { ["User"] = "x" }) { DataOperationCallback = r => returned = r.ReturnedRowId };
                f.Run(op);
                Assert.Equal(ObjectTypes.DataOperation, Assert.Single(failures));
                Assert.Equal(0, returned);

                using (var c = DalFixture.Open(f.DefaultShard))
                    c.Execute("CREATE TABLE NoSuchTable (ID INTEGER PRIMARY KEY, User TEXT)");
                using (var done = new ManualResetEventSlim())
                {
                    f.Layer.ObjectProcessed += (s, e) => done.Set();
                    f.Layer.RetryFailed();
                    Assert.True(done.Wait(20000));
                }
                Assert.Equal(1, returned);
                Assert.Single(failures);
            }
        }

        [Fact]
        public void BackupExpiryAndVacuum()
        {
            using (var f = new DalFixture())
            {
                using (var c = DalFixture.Open(f.DefaultShard))
                {
                    c.Execute("INSERT INTO WebsiteLogs (DateOfRecord, User) VALUES (@old, 'old'), (@now, 'new')", new { old = DateTime.UtcNow.AddDays(-400), now = DateTime.UtcNow });
                }

                ExpiryResult expiry = null;
                f.Run(new PerformExpiryOperation { RetentionSpan = TimeSpan.FromDays(30), Tables = new List<string> { "WebsiteLogs" }, ExpiryCompleteCallback = r => expiry = r });
                Assert.Equal(1, expiry.RowsDeleted);
                Assert.Equal(ExpiryOpResult.Completed, expiry.Results.Single().ResultStatus);
                using (var c = DalFixture.Open(f.DefaultShard))
                    Assert.Equal(new[] { "new" }, c.Query<string>("SELECT User FROM WebsiteLogs"));

                VacuumResult vacuum = null;
                f.Run(new PerformVacuumOperation { VacuumCompleteCallback = r => vacuum = r });
                Assert.Equal(VacuumOpResult.Completed, vacuum.Results.Single().ResultStatus);

                var zip = Path.Combine(f.Folder, "backup.zip");
                BackupResult backup = null;
                f.Run(new PerformBackupOperation { BackupPath = zip, AdditionalPaths = new string[0], BackupCompleteCallback = r => backup = r });
                Assert.Equal(BackupOpResult.Completed, backup.ResultStatus);
                using (var archive = ZipFile.OpenRead(zip))
                    Assert.Equal(new[] { "Default.sqlite" }, archive.Entries.Select(x => x.FullName));

                f.Run(new PerformBackupOperation { BackupPath = zip, AdditionalPaths = new string[0], BackupCompleteCallback = r => backup = r });
                Assert.Equal(BackupOpResult.TargetAlreadyExists, backup.ResultStatus);
            }
        }

        [Fact]
        public void GzipCompress_KeepsAnExistingArchive()
        {
            var folder = Path.Combine(Path.GetTempPath(), "gz_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            try
            {
                var source = Path.Combine(folder, "Default.sqlite");
                var target = Path.Combine(folder, "backup");
                File.WriteAllText(source, "first");
                Assert.Equal(CompressionResult.Complete, GzipDataCompressor.CompressFile(source, target));
                File.WriteAllText(source, "second");
                Assert.Equal(CompressionResult.TargetAlreadyExists, GzipDataCompressor.CompressFile(source, target));
                Assert.Equal(CompressionResult.Complete, GzipDataCompressor.DecompressFile(target + ".gz", Path.Combine(folder, "restored")));
                Assert.Equal("first", File.ReadAllText(Path.Combine(folder, "restored")));
            }
            finally
            {
                Directory.Delete(folder, true);
            }
        }

        private class RecordingPath : UpgradePath
        {
            public readonly List<string> Steps = new List<string>();
            private readonly string failAt;
            public RecordingPath(string source, string target, string failAt) : base(source, target, null) { this.failAt = failAt; }
            private bool Step(string name)
            {
                Steps.Add(name);
                if (name == failAt) throw new InvalidOperationException(name);
                return true;
            }
            public override bool VerifiyTargets() => Step("Verify") && base.VerifiyTargets();
            public override bool CreateTarget() => Step("Create");
            public override bool PreFixTarget() => Step("PreFix");
            public override bool CopyData() => Step("Copy");
            public override bool PostFixTarget() => Step("PostFix");
            public override bool ValidateTarget() => Step("Validate");
            public override bool TeardownOnFailure() => Step("Teardown");
        }

        private static (List<UpgradingOperationStatus> statuses, UpgradingOperationStatus? failedAt) Upgrade(UpgradePath path)
        {
            var statuses = new List<UpgradingOperationStatus>();
            UpgradingOperationStatus? failedAt = null;
            using (var done = new ManualResetEventSlim())
            {
                var op = new UpgradeOperation();
                op.SetUpgradeStep(path);
                op.StatusChanged = (s, status) => { statuses.Add(status); if (status == UpgradingOperationStatus.Complete) done.Set(); };
                op.FailureRaised = (s, status, ex) => { failedAt = status; done.Set(); };
                UpgradeManager.PerformUpgrade(op);
                Assert.True(done.Wait(20000));
            }
            return (statuses, failedAt);
        }

        [Fact]
        public void PerformUpgrade_RunsStepsInOrder_AndTearsDownOnFailure()
        {
            var folder = Path.Combine(Path.GetTempPath(), "upg_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            try
            {
                var source = Path.Combine(folder, "old.db");
                File.WriteAllText(source, "");
                var path = new RecordingPath(source, Path.Combine(folder, "new.db"), null);
                var run = Upgrade(path);
                Assert.Null(run.failedAt);
                Assert.Equal(new[] { "Verify", "Create", "PreFix", "Copy", "PostFix", "Validate" }, path.Steps);
                Assert.Equal(UpgradingOperationStatus.Complete, run.statuses.Last());

                var failing = new RecordingPath(source, Path.Combine(folder, "new.db"), "Copy");
                Assert.Equal(UpgradingOperationStatus.CopyData, Upgrade(failing).failedAt);
                Assert.True(SpinWait.SpinUntil(() => failing.Steps.Contains("Teardown"), 20000));
                Assert.Equal(new[] { "Verify", "Create", "PreFix", "Copy", "Teardown" }, failing.Steps);
            }
            finally
            {
                Directory.Delete(folder, true);
            }
        }

        [Fact]
        public void ConnectionString_WithPassword_IsStoredEncrypted()
        {
            var stored = new DatasourceConnectionString { Password = "secret", ConnectionString = "Data Source=/x/a.sqlite;Version=3" };
            Assert.DoesNotContain("a.sqlite", stored.ConnectionString);
            Assert.Equal("Data Source=/x/a.sqlite;Version=3", stored.ConnectionStringUnEncrypted);
            var wrongPassword = new DatasourceConnectionString { ConnectionString = stored.ConnectionString, Password = "other" };
            Assert.Null(wrongPassword.ConnectionStringUnEncrypted);
        }

        [Fact]
        public void ConnectionString_WithPassword_ReadsItsPropertiesDecrypted()
        {
            var stored = new DatasourceConnectionString { Password = "secret", ConnectionString = "Data Source=/x/a.sqlite;Version=3" };
            Assert.Equal("/x/a.sqlite", stored.GetPropertyValue<string>("Data Source"));
        }
    }
}
