/*
 * Turns a lazily supplied sequence of captures into a table named captures with fourteen columns,
 * one row per capture.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Data.PseudoModels;
using DataBrokerClient.DataProvider;
using Newtonsoft.Json.Linq;
using Server.Reporting.ResultsProviders;

namespace Server.DataExtraction
{
    public class DataExtractionCaptureDataProvider: IResultsProvider
    {
         private readonly Func<IEnumerable<Capture>> _source;

        public DataExtractionCaptureDataProvider(Func<IEnumerable<Capture>> source)
        {
            _source = source;
        }

        public ReportResults GetResults()
        {
            // A null source yields EmptyResults instead of a table.
            if(_source == null)
                return ReportResults.EmptyResults;

            // The source function is called here, but Select is deferred, so captures are read
            // only as rows are enumerated. Both id and common_id carry CommonId, enums are written
            // as ints, and time uses a fixed format with a literal T and Z.
            return new ReportResults("captures",
                columns: new[]{"id","host","user", "type", "screenshot_location","recording_location", "severity", "notes", "status", "term", "policy", "definition", "common_id", "time"},
                rows: _source().Select(capture => new ResultRow(new object[]{ capture.CommonId, capture.Host, capture.User, (int)capture.Type, capture.ScreenshotLocation, capture.RecordingLocation, (int)capture.Severity, capture.Notes, (int)capture.Status, capture.Term, capture.Policy, capture.Definition, capture.CommonId, capture.Time.ToString("yyyy-MM-ddTHH:mm:ssZ") })));
        }

    }
}
