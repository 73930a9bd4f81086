using System;
using System.Collections.Generic;
using System.Linq;
using Data.PseudoModels;
using DataBrokerClient.DataProvider;
using Server.Reporting.ResultsProviders;

namespace Server.Reporting
{
    public class RecordingDataProvider : IResultsProvider
    {
        private readonly Func<IEnumerable<Recording>> _source;

        public RecordingDataProvider(Func<IEnumerable<Recording>> source)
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
                "recordings",
                new[]
                {
                    "id", "location"
                },
                _source().Select(
                    recording => new ResultRow(
                        new object[]
                        {
                            recording.Id,
                            recording.Location
                        }
                        )
                    )
                );
        }
    }
}
