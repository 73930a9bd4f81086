/*
 * Gathers the server's recorded activity for export in two forms: database-backed streams and
 * changed files on disk. A database stream first picks the databases for the current look-back
 * window. It then wraps the matching per-database services in a StreamableDataSource with the
 * configured row cap. Finally it asks for items newer than the window, starting one past the last
 * id stored under that stream's key. A file source lists candidate paths and drops those whose
 * write time has not passed the recorded status for the source. It lazily turns the rest into
 * numbered FileData records with their blob content.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Data;
using Data.Core.Services;
using log4net;
using Server.DataExtraction;
using Server.Reporting;

namespace Server.Data
{
    using global::Data.Models;
    using global::Data.PseudoModels;
    using Capture = global::Data.PseudoModels.Capture;

    public class DataSources
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private readonly IDatabaseProvider _builder;
        private readonly TimeSpan _queryPeriod;
        private readonly IServiceFactory _serviceFactory;
        private readonly ITransformFactory _transformFactory;
        private readonly ILastIdService _lastIdService;
        private readonly StreamableDataSourceConfig _streamableDataSourceConfig;
        private readonly IFileSourceStatusService _fileSourceStatusService;
        /// <summary>
        /// Evaluated afresh on every call, so a change of mode applies to the next request. While
        /// it is true, windows and applications come back empty and group links use the concise
        /// filtered service.
        /// </summary>
        private readonly Func<bool> _isProvidingCapturesOnly;

        public DataSources(IDatabaseProvider builder, TimeSpan queryPeriod, IServiceFactory serviceFactory, ITransformFactory transformFactory, ILastIdService lastIdService, StreamableDataSourceConfig streamableDataSourceConfig, IFileSourceStatusService fileSourceStatusService, Func<bool> isProvidingCapturesOnly)
        {
            _builder = builder;
            _queryPeriod = queryPeriod;
            _serviceFactory = serviceFactory;
            _transformFactory = transformFactory;
            _lastIdService = lastIdService;
            _streamableDataSourceConfig = streamableDataSourceConfig;
            _fileSourceStatusService = fileSourceStatusService;
            _isProvidingCapturesOnly = isProvidingCapturesOnly;
        }

        private int MaximumRowsFromDb => _streamableDataSourceConfig.MaximumRowsFromDb;

        public IEnumerable<Screenshot> GetScreenshots()
        {
            // TimeRange is read twice here, once to pick the databases and once as the cut-off,
            // and it is recomputed on each read.
            return new StreamableDataSource<Screenshot>(_serviceFactory.ScreenShotServices(_builder.Databases(TimeRange)), MaximumRowsFromDb, _transformFactory, _streamableDataSourceConfig).GetItemsNewerThan(TimeRange, GetIndexToStartFrom("screenshots"));
        }

        private long GetIndexToStartFrom(string source)
        {
            // Resumes just after the last id recorded under the key, so a stored 41 gives 42. Each
            // stream passes its own key, so the streams advance independently.
            return _lastIdService.GetLastId(source) + 1;
        }

        public IEnumerable<Recording> GetRecordings()
        {
            return new StreamableDataSource<Recording>(_serviceFactory.RecordingService(_builder.Databases(TimeRange)), MaximumRowsFromDb, _transformFactory, _streamableDataSourceConfig).GetItemsNewerThan(TimeRange, GetIndexToStartFrom("recordings"));
        }

        public IEnumerable<FileData> GetRecordingsPrivate(string pathPrefix, string sourceName, IBlobProvider blobProvider)
        {
            // Lists every file under Recordings recursively, then drops paths beginning with the
            // PUBLIC subfolder of Recordings. The test is a plain string prefix, so it depends on
            // the enumerated paths having the same form that Path.Combine produces.
            var files = _fileSourceStatusService.EnumerateFiles(Path.Combine(pathPrefix, "Recordings"), "*.*", SearchOption.AllDirectories).Where(f => !f.StartsWith(Path.Combine(pathPrefix, "Recordings", "PUBLIC"))).ToList();
            return YieldFileData(sourceName, blobProvider, RemoveFilesThatHaveNotChanged(sourceName, files));
        }

        public IEnumerable<Capture> GetCaptures()
        {
            return new StreamableDataSource<Capture>(_serviceFactory.CaptureService(_builder.Databases(TimeRange)), MaximumRowsFromDb, _transformFactory, _streamableDataSourceConfig).GetItemsNewerThan(TimeRange, GetIndexToStartFrom("captures"));
        }

        public IEnumerable<Capture> GetUnfilteredCaptures()
        {
            // Bypasses StreamableDataSource: there is no row cap and no resume from a last id, so
            // this returns whatever GetAllCaptures yields for each selected database. Each service
            // must be an ICaptureService, or the Cast throws during enumeration.
            return _serviceFactory.CaptureService(_builder.Databases(TimeRange)).Cast<ICaptureService>().SelectMany(c => c.GetAllCaptures());
        }

        public IEnumerable<Group> GetGroups()
        {
            // Reads the separate groups database directly, with no time window and no last-id
            // tracking.
            return new GroupService(_builder.GetGroupsDatabase()).GetAllGroups();
        }

        public IEnumerable<CommonIdToGroup> GetCommonIdToGroup()
        {
            // The flag is read here for the log and read again below, so the logged mode and the
            // chosen service come from two separate calls.
            Log.InfoFormat("DataSources: Insight request for data will be provided using {0}", _isProvidingCapturesOnly() ? "captures only" : "full details");
            return new StreamableDataSource<CommonIdToGroup>(_isProvidingCapturesOnly() ? _serviceFactory.ConciseFilteredCommonIdToGroupService(_builder.Databases(TimeRange)) : _serviceFactory.CommonIdToGroupService(_builder.Databases(TimeRange)), MaximumRowsFromDb, _transformFactory, _streamableDataSourceConfig).GetItemsNewerThan(TimeRange, GetIndexToStartFrom("common_id_to_groups"));
        }

        public IEnumerable<Window> GetWindows()
        {
            if (_isProvidingCapturesOnly())
            {
                // In captures-only mode the databases and the last-id service are not touched at
                // all.
                return new List<Window>();
            }
            return new StreamableDataSource<Window>(_serviceFactory.WindowService(_builder.Databases(TimeRange)), MaximumRowsFromDb, _transformFactory, _streamableDataSourceConfig).GetItemsNewerThan(TimeRange, GetIndexToStartFrom("windows"));
        }

        public IEnumerable<Website> GetWebsites()
        {
            return new StreamableDataSource<Website>(_serviceFactory.WebsiteService(_builder.Databases(TimeRange)), MaximumRowsFromDb, _transformFactory, _streamableDataSourceConfig).GetItemsNewerThan(TimeRange, GetIndexToStartFrom("websites"));
        }

        public IEnumerable<Application> GetApplications()
        {
            if (_isProvidingCapturesOnly())
            {
                return new List<Application>();
            }
            return new StreamableDataSource<Application>(_serviceFactory.ApplicationService(_builder.Databases(TimeRange)), MaximumRowsFromDb, _transformFactory, _streamableDataSourceConfig).GetItemsNewerThan(TimeRange, GetIndexToStartFrom("applications"));
        }

        public IEnumerable<DeleteLog> GetDeleteLogs()
        {
            return new StreamableDataSource<DeleteLog>(_serviceFactory.DeleteLogsService(_builder.Databases(TimeRange)), MaximumRowsFromDb, _transformFactory, _streamableDataSourceConfig).GetItemsNewerThan(TimeRange, GetIndexToStartFrom("delete_logs"));
        }

        public IEnumerable<PrintLog> GetPrintLogs()
        {
            return new StreamableDataSource<PrintLog>(_serviceFactory.PrintLogsService(_builder.Databases(TimeRange)), MaximumRowsFromDb, _transformFactory, _streamableDataSourceConfig).GetItemsNewerThan(TimeRange, GetIndexToStartFrom("print_logs"));
        }

        public IEnumerable<SecurityLog> GetSecurityLogs()
        {
            return new StreamableDataSource<SecurityLog>(_serviceFactory.SecurityLogsService(_builder.Databases(TimeRange)), MaximumRowsFromDb, _transformFactory, _streamableDataSourceConfig).GetItemsNewerThan(TimeRange, GetIndexToStartFrom("security_logs"));
        }

        public IEnumerable<FileData> GetClients(string pathPrefix, string sourceName, IBlobProvider blobProvider)
        {
            // Uses a single fixed path and lists no folder, so only the change check decides
            // whether this path is yielded.
            var results = new List<string> { Path.Combine(pathPrefix, @"Data", @"Clients.txt") };
            return YieldFileData(sourceName, blobProvider, RemoveFilesThatHaveNotChanged(sourceName, results));
        }

        public IEnumerable<FileData> GetInventory(string pathPrefix, string sourceName, IBlobProvider blobProvider)
        {
            var files = _fileSourceStatusService.EnumerateFiles(Path.Combine(pathPrefix, @"Inventory"), "*.*", SearchOption.AllDirectories).ToList();
            return YieldFileData(sourceName, blobProvider, RemoveFilesThatHaveNotChanged(sourceName, files));
        }

        public IEnumerable<FileData> GetComputerLogging(string pathPrefix, string sourceName, IBlobProvider blobProvider)
        {
            var files = _fileSourceStatusService.EnumerateFiles(Path.Combine(pathPrefix, @"ComputerLoggingV2"), "*.*", SearchOption.AllDirectories);
            // Sorted oldest write first, so the ids that YieldFileData assigns follow write order.
            // The watermark rule applies only when the caller passes the source name
            // computer_logging.
            return YieldFileData(sourceName, blobProvider, RemoveFilesThatHaveNotChanged(sourceName, files).OrderBy(f => f.LastWriteTime));
        }

        public IEnumerable<FileData> GetAuditLogs(string pathPrefix, string sourceName, IBlobProvider blobProvider)
        {
            var results = _fileSourceStatusService.EnumerateFiles(Path.Combine(pathPrefix, @"ConsoleLogs"), "*.*", SearchOption.AllDirectories).ToList();
            return YieldFileData(sourceName, blobProvider, RemoveFilesThatHaveNotChanged(sourceName, results));
        }

        public IEnumerable<FileData> GetXmlSettings(string pathPrefix, string sourceName, IBlobProvider blobProvider)
        {
            var results = new List<string> { Path.Combine(pathPrefix, @"Data", @"AcceptableUsePolicySignatures.xml"), Path.Combine(pathPrefix, @"Data", @"Groups.xml"), Path.Combine(pathPrefix, @"Data", @"Licence.xml"), Path.Combine(pathPrefix, @"Data", @"ManagedPolicies.xml"), Path.Combine(pathPrefix, @"Data", @"PCreditUsers.xml"), Path.Combine(pathPrefix, @"Data", @"Policies.xml"), Path.Combine(pathPrefix, @"Data", @"SettingsV2.xml"), Path.Combine(pathPrefix, @"Data", @"SoftwareLicencing.xml"), Path.Combine(pathPrefix, @"Data", @"USBStickTracking.xml") };
            return YieldFileData(sourceName, blobProvider, RemoveFilesThatHaveNotChanged(sourceName, results));
        }

        private IEnumerable<FileInfo> RemoveFilesThatHaveNotChanged(string sourceName, IEnumerable<string> results)
        {
            // Status entries are keyed by Location, and ToDictionary throws if two entries share a
            // location. The dictionary is built now, but the filtering below runs lazily when the
            // caller enumerates.
            var status = _fileSourceStatusService.GetStatus(sourceName).Files.ToDictionary(info => info.Location);
            // A path is kept when the status has no entry for it, or when its current write time
            // is strictly later than the recorded one. For example, recorded 10:00 with current
            // 10:00 drops the file, and current 10:05 keeps it. A kept file's write time is read a
            // second time to fill FileInfo.
            return sourceName == "computer_logging" ? RemoveFilesThatHaveNotChangedForComputerLogging(results, status) : results.Where(result => !status.ContainsKey(result) || _fileSourceStatusService.GetLastWriteTime(result) > status[result].LastWriteTime).Select(f => new FileInfo { Path = f, LastWriteTime = _fileSourceStatusService.GetLastWriteTime(f) });
        }

        private IEnumerable<FileInfo> RemoveFilesThatHaveNotChangedForComputerLogging(IEnumerable<string> results, IReadOnlyDictionary<string, LastWriteInfo> lastWriteInfos)
        {
            // Only a "*" entry counts here, acting as one watermark for every file; per-path
            // entries are ignored. With a 10:00 watermark, files written at 09:59 and 10:00 are
            // dropped and a file written at 10:01 is kept. Without a "*" entry, every listed file
            // is returned.
            if(lastWriteInfos.TryGetValue("*", out var lastWriteInfo))
                return results.Where(result => _fileSourceStatusService.GetLastWriteTime(result) > lastWriteInfo.LastWriteTime).Select(f => new FileInfo { Path = f, LastWriteTime = _fileSourceStatusService.GetLastWriteTime(f) });
            return results.Select(f => new FileInfo { Path = f, LastWriteTime = _fileSourceStatusService.GetLastWriteTime(f) });
        }

        private static IEnumerable<FileData> YieldFileData(string sourceName, IBlobProvider blobProvider, IEnumerable<FileInfo> files)
        {
            // As an iterator, nothing here runs, not even this log line, until the result is
            // enumerated. Ids restart at 1 on each enumeration and follow the order of the files.
            Log.InfoFormat("Beginning to stream data for source: {0}", sourceName);
            int fileId = 1;
            var count = 0;
            foreach (var file in files)
            {
                count++;
                // Each blob is fetched only when its record is yielded, so content loads one file
                // at a time as the consumer pulls.
                yield return new FileData { Id = fileId++, Location = file.Path, LastWriteTime = file.LastWriteTime, Data = blobProvider.GetBlob(file.Path).Data };
            }
            Log.InfoFormat("Source: {0} completed, returned: {1} new or updated files", sourceName, count);
        }

        private DateTime TimeRange
        {
            get
            {
                // Subtracting a period longer than the time since DateTime.MinValue throws, and
                // the MinValue fallback then means there is no lower bound. A seven-day period
                // read at noon on the 10th gives noon on the 3rd.
                try
                {
                    return DateTime.Now - _queryPeriod;
                }
                catch (Exception)
                {
                    return DateTime.MinValue;
                }
            }
        }
        /// <summary>
        /// A nested pair of path and write time; inside DataSources it hides System.IO.FileInfo.
        /// </summary>
        private class FileInfo
        {
            public string Path { get; set; }
            public DateTime LastWriteTime { get; set; }
        }
    }
}
