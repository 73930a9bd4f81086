using System;
using System.Collections.Generic;
using System.Linq;
using Data.PseudoModels;
using DataBrokerClient.DataProvider;
using Server.Reporting.ResultsProviders;

namespace Server.Reporting
{
    public class CaptureDataProvider : IResultsProvider
    {
        private readonly Func<IEnumerable<Capture>> _source;

        public CaptureDataProvider(Func<IEnumerable<Capture>> source)
        {
            _source = source;
        }

        public ReportResults GetResults()
        {
            if (_source == null)
            {
                return ReportResults.EmptyResults;
            }

            return new ReportResults(
                "captures",
                new[]
                {
                    "id", "host", "user", "type", "screenshot_id", "recording_id", "severity",
                    "notes", "status", "term", "policy",
                    "definition", "common_id", "time"
                },
                _source().Select(
                    capture => new ResultRow(
                        new object[]
                        {
                            capture.Id,
                            capture.Host,
                            capture.User,
                            (int)capture.Type,
                            capture.Screenshot == null ? "" : capture.Screenshot.ToString(),
                            capture.Recording == null ? "" : capture.Recording.ToString(),
                            (int)capture.Severity,
                            capture.Notes,
                            (int)capture.Status,
                            capture.Term,
                            capture.Policy,
                            capture.Definition,
                            capture.CommonId,
                            capture.Time.ToString("yyyy-MM-ddTHH:mm:ssZ")
                        }
                        )
                    )
                );
        }
    }
}
