using System;
using System.Collections.Generic;
using DataBrokerClient.DataProvider;

namespace Server.Reporting.ResultsProviders
{
    public class SchoolDataProvider : IResultsProvider
    {
        private readonly IDictionary<String, String> _configuration;


        public SchoolDataProvider(Func<IDictionary<String, String>> configurationSource)
        {
            if (configurationSource != null)
            {
                _configuration = configurationSource();
            }
        }

        public ReportResults GetResults()
        {
            if (_configuration == null)
            {
                return ReportResults.EmptyResults;
            }

            return new ReportResults(
                "school",
                new[] { "server_id", "school_id", "school_name", "school_location", "organisation_id" },
                new[] {
                    new ResultRow(new object[] {
                        Value("server_id"),
                        Value("school_id"),
                        Value("school_name"),
                        Value("school_location"),
                        Value("organisation_id")
                    })
                }
                );
        }

        private String Value(String key)
        {
            _configuration.TryGetValue(key, out var value);
            return value ?? "";
        }
    }
}
