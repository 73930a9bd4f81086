using Dapper;
using Data;
using Data.Core.Services;
using Data.Dapper;
using Data.Models;
using Data.Queries;
using Data.Queries.Captures;
using Data.Queries.DatabaseProvider;
using DataAccessLayer.Warehousing.Datasources;
using SharedDataModels;
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using Xunit;
using Capture = Data.Models.Capture;
using PseudoScreenshot = Data.PseudoModels.Screenshot;
using CaptureSeverity = Definitions.CaptureSeverity;
using CaptureStatus = Definitions.CaptureStatus;
using CaptureType = Definitions.CaptureType;

namespace Product.Tests.Data
{
    /// <summary>Shards laid out with the columns 008 reads (the log tables of 025's table classes)</summary>
    public sealed class ShardFolder : IDisposable
    {
        public static readonly DateTime Cut = new DateTime(2024, 5, 1);
        public string Folder { get; } = Path.Combine(Path.GetTempPath(), "data_" + Guid.NewGuid().ToString("N"));

        private const string Log = "ID INTEGER PRIMARY KEY, DateOfRecord DATETIME, Hostname TEXT, User TEXT, ";
        private static readonly string[] Tables =
        {
            "ViolationLogs (" + Log + "ViolationType INTEGER, Reason TEXT, ScreenshotLocation TEXT, VideoLocation TEXT, Severity INTEGER, Notes TEXT, ViolationStatus INTEGER, Trigger TEXT, PolicyName TEXT, Definition TEXT, ScreenshotHash TEXT, CommonID INTEGER)",
            "ApplicationLogs (" + Log + "Path TEXT, CommonID INTEGER)",
            "DeleteLogs (" + Log + "Path TEXT, CommonID INTEGER)",
            "PrintLogs (" + Log + "DocumentTitle TEXT, Printer TEXT, ColourMono TEXT, Copies INTEGER, Pages INTEGER, PaperSize INTEGER, CommonID INTEGER)",
            "SecurityLogs (" + Log + "Action INTEGER, ExtraInfo TEXT, CommonID INTEGER)",
            "WebsiteLogs (" + Log + "URL TEXT, CommonID INTEGER)",
            "WindowLogs (" + Log + "WindowCaption TEXT, Status TEXT, CommonID INTEGER)",
            "GroupToCommonId (ID INTEGER PRIMARY KEY, DateOfRecord DATETIME, GroupId INTEGER, CommonId INTEGER)",
            "Groups (ID INTEGER PRIMARY KEY, GroupGuid TEXT, GroupName TEXT, GroupType INTEGER)"
        };

        public ShardFolder() { Directory.CreateDirectory(Folder); }

        public string Path_(string name) => Path.Combine(Folder, name);
        public string Cs(string name) => $"Data Source={Path_(name)};Version=3;";

        /// <summary>Creates a shard; every log table gets rows ID 1..3 (CommonID 11..13), the first one before Cut</summary>
        public string Create(string name, bool rows = true)
        {
            using (var c = new SQLiteConnection(Cs(name)))
            {
                c.Open();
                foreach (var table in Tables)
                    c.Execute("CREATE TABLE " + table);
                if (!rows) return Cs(name);
                for (int i = 1; i <= 3; i++)
                {
                    var p = new { when = i == 1 ? Cut.AddDays(-10) : Cut.AddDays(i), user = "user" + i, cid = 10 + i, shot = "shot" + i + ".png", video = i == 3 ? null : "video" + i };
                    c.Execute("INSERT INTO ViolationLogs (DateOfRecord, Hostname, User, ViolationType, Severity, ViolationStatus, Trigger, PolicyName, ScreenshotLocation, VideoLocation, ScreenshotHash, CommonID) VALUES (@when, 'pc', @user, 1, 2, 0, 'term', 'policy', @shot, @video, '0aff', @cid)", p);
                    foreach (var table in new[] { "ApplicationLogs", "DeleteLogs" })
                        c.Execute($"INSERT INTO {table} (DateOfRecord, Hostname, User, Path, CommonID) VALUES (@when, 'pc', @user, 'C:/x', @cid)", p);
                    c.Execute("INSERT INTO PrintLogs (DateOfRecord, Hostname, User, DocumentTitle, Copies, Pages, PaperSize, CommonID) VALUES (@when, 'pc', @user, 'doc', 1, 2, 9, @cid)", p);
                    c.Execute("INSERT INTO SecurityLogs (DateOfRecord, Hostname, User, Action, ExtraInfo, CommonID) VALUES (@when, 'pc', @user, 4, 'x', @cid)", p);
                    c.Execute("INSERT INTO WebsiteLogs (DateOfRecord, Hostname, User, URL, CommonID) VALUES (@when, 'pc', @user, 'http://x', @cid)", p);
                    c.Execute("INSERT INTO WindowLogs (DateOfRecord, Hostname, User, WindowCaption, Status, CommonID) VALUES (@when, 'pc', @user, 'caption', '1', @cid)", p);
                    c.Execute("INSERT INTO GroupToCommonId (DateOfRecord, GroupId, CommonId) VALUES (@when, @group, @cid)", new { p.when, group = i == 2 ? 7 : 1, p.cid });
                }
                c.Execute("INSERT INTO GroupToCommonId (DateOfRecord, GroupId, CommonId) VALUES (@when, 1, 99)", new { when = Cut.AddDays(5) });
                c.Execute("INSERT INTO Groups (GroupGuid, GroupName, GroupType) VALUES ('ENTIRENETWORK', 'Entire Network', 0)");
            }
            return Cs(name);
        }

        public void Dispose()
        {
            SQLiteConnection.ClearAllPools();
            GC.Collect();
            try { Directory.Delete(Folder, true); } catch (IOException) { }
        }
    }

    public class DataTests
    {
        [Fact]
        public void DatabaseAggregator_QueriesShardsFromTheCatalogue_IndexedByDatabase()
        {
            using (var f = new ShardFolder())
            {
                var catalogue = new DatasourceManager(f.Folder + Path.DirectorySeparatorChar, "cata.logs");
                f.Create("Default.sqlite");
                var second = f.Create("Second.sqlite", rows: false);
                catalogue.AddConnectionString(new DatasourceConnectionString("Second", second, "SQLite"));
                catalogue.AddDatasource(new Datasource("Second"));
                var ds = catalogue.GetDatasource("Second");
                ds.ConnectionString = catalogue.GetConnectionString("Second");
                catalogue.UpdateDatasource(ds);
                new SQLiteConnection(second).Dispose();
                File.SetLastWriteTime(f.Path_("Default.sqlite"), DateTime.Now.AddDays(-2));
                File.SetLastWriteTime(f.Path_("Second.sqlite"), DateTime.Now.AddDays(-1));

                var providers = new Database(new Session($"Data Source={f.Path_("cata.logs")};Version=3")).Query(new GetAllDatabases()).SortByMostRecentFirst().ToList();
                Assert.Equal(new[] { "Second.sqlite", "Default.sqlite" }, providers.Select(p => Path.GetFileName(p.ExtractDbFilename())));
                Assert.Empty(providers.SortByMostRecentFirst(DateTime.Now));

                var aggregator = new DatabaseAggregator(providers.Select(p => new Database(new Session(p.ConnectionString), p.Id, p.LastModified)).ToList());
                using (var c = new SQLiteConnection(second)) { c.Open(); c.Execute("INSERT INTO ViolationLogs (User, CommonID) VALUES ('other', 1)"); }
                var captures = aggregator.Query(new GetAllCaptures()).ToList();
                var defaultId = providers.Single(p => p.ConnectionString.Contains("Default")).Id;
                var secondId = providers.Single(p => p.ConnectionString.Contains("Second")).Id;
                Assert.Equal(new[] { 1L, 2L, 3L }, captures.Where(x => x.DatabaseId == defaultId).Select(x => x.Value.Id));
                Assert.Equal("other", captures.Single(x => x.DatabaseId == secondId).Value.User);
                Assert.Equal("user2", aggregator.Query(defaultId, new GetCaptureForId(2)).User);
                Assert.Throws<DatabaseNotFoundException>(() => aggregator.Query(12345, new GetCaptureForId(2)));
            }
        }

        [Fact]
        public void StreamableServices_NextSetAfterIndex_AndRangeNewerThan()
        {
            using (var f = new ShardFolder())
            {
                var db = new Database(new Session(f.Create("s.sqlite")), 1, DateTime.Now);
                var services = new IStreamableService[]
                {
                    new CaptureService(db), new ScreenshotService(db), new ApplicationService(db), new WebsiteService(db), new WindowService(db),
                    new PrintLogsService(db), new DeleteLogsService(db), new SecurityLogsService(db), new CommonIdToGroupService(db)
                };
                foreach (var service in services)
                {
                    var name = service.GetType().Name;
                    var range = service.GetIndexRangeForItemsNewerThan(ShardFolder.Cut);
                    Assert.True(range.Id == 2 && range.ItemCount == (service is CommonIdToGroupService ? 3 : 2), name + " " + range);
                    Assert.Equal(service is CommonIdToGroupService ? new long[] { 2, 3, 4 } : new long[] { 2, 3 }, service.GetNextSetOfItemsAfterIndex<IEntity>(2, 5, 0).Select(x => x.Id));
                    var common = service.GetCommonIdRangeForItemsNewerThan(ShardFolder.Cut, 13);
                    Assert.True(common.Id == 13 && common.ItemCount == (service is CommonIdToGroupService ? 2 : 1), name + " " + common);
                    Assert.Equal(new long[] { 12, 13 }, service.GetNextSetOfItemsAfterCommonId<IEntity>(12, 2, 0).Select(x => ((ICommonIdEntity)x).CommonId));
                }

                var recordings = new RecordingService(db);
                Assert.Equal(new long[] { 2 }, recordings.GetNextSetOfItemsAfterIndex<IEntity>(2, 5, 0).Select(x => x.Id));
                var screenshot = new ScreenshotService(db).GetNextSetOfItemsAfterIndex<PseudoScreenshot>(1, 1, 0).Single();
                Assert.Equal(new byte[] { 0x0a, 0xff }, screenshot.Hash);

                // only common ids that belong to captures; the concise form streams downwards from lowestIndex
                Assert.Equal(new long[] { 11, 12, 13 }, new FilteredCommonIdToGroupService(db).GetNextSetOfItemsAfterIndex<CommonIdToGroup>(1, 10, 0).Select(x => x.CommonId));
                var concise = new ConciseFilteredCommonIdToGroupService(db);
                Assert.Equal(new long[] { 3, 2 }, concise.GetNextSetOfItemsAfterIndex<CommonIdToGroup>(2, 2, 2).Select(x => x.Id));
                Assert.Equal(new long[] { 13, 12 }, concise.GetNextSetOfItemsAfterCommonId<CommonIdToGroup>(0, 2, 12).Select(x => x.CommonId));

                var group = new GroupService(db).GetAllGroupsWithGuids().Single();
                Assert.Equal("Entire Network|ENTIRENETWORK", group.Name + "|" + group.Guid);
            }
        }

        [Fact]
        public void StreamableDataSource_StreamsEveryNewerItemOfEachShard_TheLaterShardsIdsOffset()
        {
            using (var f = new ShardFolder())
            {
                var services = new[] { "a.sqlite", "b.sqlite" }.Select((name, i) => new WebsiteService(new Database(new Session(f.Create(name)), i + 1, DateTime.Now.AddDays(i)))).ToList();

                var items = new global::Server.Data.StreamableDataSource<Website>(services, 1, new global::Server.Data.TransformFactory(), new global::Server.Data.StreamableDataSourceConfig())
                    .GetItemsNewerThan(ShardFolder.Cut);

                Assert.Equal(new[] { 2L, 3L, 5000000002L, 5000000003L }, items.Select(x => x.Id));
            }
        }

        private static CaptureQueryFilters Filters(IEnumerable<string> users = null) => new CaptureQueryFilters
        {
            Severity = new[] { SharedDataModels.CaptureSeverity.Severe },
            Status = new[] { SharedDataModels.CaptureStatus.Unclassified },
            Type = new[] { SharedDataModels.CaptureType.WrittenWord },
            Users = (users ?? new string[0]).Select(u => new User { Name = u }).ToList(),
            Policies = new List<string>()
        };

        [Fact]
        public void CaptureSearch_Access_Timeline_AndCaptureWrites()
        {
            using (var f = new ShardFolder())
            {
                var db = new Database(new Session(f.Create("s.sqlite")), 1, DateTime.Now);
                var anchor = ShardFolder.Cut.AddDays(30);

                Assert.Equal(new long[] { 3, 2, 1 }, db.Query(new GetUserAccessibleCaptures(new long[0], anchor, Filters())).Select(x => x.Id));
                Assert.Equal(new long[] { 3, 1 }, db.Query(new GetUserAccessibleCaptures(new long[] { 1 }, anchor, Filters())).Select(x => x.Id));
                Assert.Equal(new long[] { 3 }, db.Query(new GetUserAccessibleCaptures(new long[] { 1 }, anchor, Filters(), limit: 1)).Select(x => x.Id));
                var byUserAndDate = Filters(new[] { "user2", "user3" });
                byUserAndDate.DateRange = new DateRange { From = ShardFolder.Cut, To = ShardFolder.Cut.AddDays(2) };
                Assert.Equal(new long[] { 2 }, db.Query(new GetUserAccessibleCaptures(new long[0], anchor, byUserAndDate)).Select(x => x.Id));
                var minorOnly = Filters();
                minorOnly.Severity = new[] { SharedDataModels.CaptureSeverity.Minor };
                Assert.Empty(db.Query(new GetUserAccessibleCaptures(new long[0], anchor, minorOnly)));
                Assert.Equal(2L, db.Query(new GetUserAccessibleCapturesCount(new long[] { 1 }, anchor, Filters())).Single());

                Assert.True(db.Query(new HasAccessToCapture(2, new long[] { 7 })));
                Assert.False(db.Query(new HasAccessToCapture(2, new long[] { 1 })));

                var timeline = db.Query(new GetTimelineForUser(new TimelineSqlBuilder(), new { startDate = ShardFolder.Cut, endDate = anchor, username = "user2" })).ToList();
                Assert.Equal(6, timeline.Count);
                Assert.Contains(timeline, x => x.Action == "flagged a capture" && x.Detail == "term (From: policy)" && x.Id == 12);
                Assert.Empty(db.Query(new GetTimelineForUser(new TimelineSqlBuilder(), new { startDate = ShardFolder.Cut, endDate = anchor, username = "user1" })));

                var created = db.Query(new CreateCapture(new CaptureContent { DateOfRecord = anchor, Hostname = "pc9", User = "new", ViolationType = CaptureType.Website, Severity = CaptureSeverity.Moderate, ViolationStatus = CaptureStatus.Unclassified, Trigger = "t", PolicyName = "p" }));
                Assert.Equal(4, created.Id);
                Assert.Equal(100, created.CommonId);
                Assert.True(db.Query(new HasAccessToCapture(created.Id, new long[] { 1 })));

                Assert.True(db.Query(new UpdateCapture(new CaptureWithOrigin { Id = 4, Notes = "checked", Severity = (int)CaptureSeverity.Severe, ViolationStatus = (int)CaptureStatus.Resolved })));
                var updated = db.Query(new GetCaptureForId(4));
                Assert.Equal("checked|Severe|Resolved|pc9", $"{updated.Notes}|{updated.Severity}|{updated.ViolationStatus}|{updated.Hostname}");

                var link = db.Query(new CreateGroupToCommonId(5, ShardFolder.Cut));
                Assert.Equal(101, link.CommonId);
                Assert.Equal(5, link.GroupId);

                var empty = new Database(new Session(f.Create("e.sqlite", rows: false)), 2, DateTime.Now);
                var first = empty.Query(new CreateCapture(new CaptureContent { DateOfRecord = anchor, User = "new", Trigger = "t", PolicyName = "p" }));
                Assert.True(empty.Query(new HasAccessToCapture(first.Id, new long[] { 1 })));
            }
        }
    }
}
