/*
 * Reads log captures from the configured log file location through a data source built by
 * DataSourcesBuilder, with a maximum age of 90 days. Each capture is mapped to the Capture model,
 * with enums as names and the time as a sortable string.
 */
using System.Collections.Generic;
using System.Linq;
using CyviVik;
using Server.Data;
using Server.DataExtraction;
using Web.Models;

namespace Web.Services
{
    public class LogsService : ILogsService
    {
        private const int LogsMaximumLifetimeInDays = 90;

        public IEnumerable<Capture> GetLogs()
        {
            var logFileLocation = TaltetraServerInstance.TaltetraServer.ApplicationData.TaltetraSettings.LogFileLocation;
            // The 90-day limit is passed to the builder as the maximum age of data it reads.
            var maxAge = System.TimeSpan.FromDays(LogsMaximumLifetimeInDays);
            var transformFactory = new TransformFactory();
            var lastIdService = new NullLastIdService();
            var streamableDataSourceConfig = new StreamableDataSourceConfig();
            var fileSourceStatusService = new FileSourceStatusService();
            // The builder takes a function that says whether exit events are shown; this one
            // returns true.
            bool showExitEvents() { return true; }
            var dataSource = DataSourcesBuilder.Build(logFileLocation, maxAge, transformFactory, lastIdService, streamableDataSourceConfig, fileSourceStatusService, showExitEvents);
            var logs = dataSource.GetCaptures();
            // The mapping is deferred, so captures are converted only as the caller enumerates
            // them.
            return logs.Select(c => new Capture
            {
                Id = c.Id,
                Host = c.Host,
                User = c.User,
                Type = c.Type.ToString(),
                Screenshot = c.Screenshot,
                Recording = c.Recording,
                Severity = c.Severity.ToString(),
                Notes = c.Notes,
                Status = c.Status.ToString(),
                Term = c.Term,
                Policy = c.Policy,
                Definition = c.Definition,
                CommonId = c.CommonId,
                Time = c.Time.ToString("s")
            });
        }
    }
}
