using DataAccessLayer.Models.Queries;
using System;
using System.Collections.Generic;

namespace DataAccessLayer.Models.QueueObjects.QueryOperations
{
    /// <summary>
    /// Interface for object resulting from SQL queries that are ran internally. Interface for IQueryResult that describes the overall outcome of the query, plus results
    /// </summary>
    public interface IQueryResult
    {
        /// <summary>
        /// List of datasources that responded
        /// </summary>
        int[] RespondingDatasources { get; set; }

        /// <summary>
        /// Object to analyse other datasource results for more information about the success / failure of each datasource
        /// </summary>
        List<DatasourceResponse> DatasourceResponses { get; set; }

        /// <summary>
        /// Results from master query
        /// </summary>
        IEnumerable<object> Results { get; set; }

        /// <summary>
        /// Overall outcome from query, check here first
        /// </summary>
        QueryResultState OverallResult { get; set; }

        /// <summary>
        /// Number of MS Elapsed during the actual query (from when it left the queue to when all datasources responded)
        /// </summary>
        long ExecutionTimeMS { get; set; }
    }
}
