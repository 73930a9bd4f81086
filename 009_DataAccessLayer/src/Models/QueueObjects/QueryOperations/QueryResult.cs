using DataAccessLayer.Models.Queries;
using System;
using System.Collections.Generic;
using System.Linq;

namespace DataAccessLayer.Models.QueueObjects.QueryOperations
{
    public class QueryResult : IQueryResult
    {
        public int[] RespondingDatasources { get; set; }

        /// <summary>
        /// Will contain the list of responses for a given query, with any EXCEPTIONS and which datasourceid they occurred under
        /// </summary>
        public List<DatasourceResponse> DatasourceResponses { get; set; }

        /// <summary>
        /// Will contain the list of all responses, deliniated by column binding, that was received from querying against the various datasources.
        /// </summary>
        public IEnumerable<object> Results { get; set; }

        /// <summary>
        /// This is the internal status of the result, and is used to check if the WHOLE query failed (as opposed to something that just happened to be metadata)
        /// </summary>
        public QueryResultState OverallResult { get; set; }

        /// <summary>
        /// This is the execution time of the query
        /// </summary>
        public long ExecutionTimeMS { get; set; }


        public QueryResult()
        {
            OverallResult = QueryResultState.Complete;
            RespondingDatasources = new int[0];
            DatasourceResponses = new List<DatasourceResponse>();
            
        }

        public void AddFailedResponder(int id, Exception failure)
        {
            DatasourceResponses.Add(new DatasourceResponse(id, QueryResultState.Failed, failure));
        }

        public void AddCompleteResponder(int id)
        {
            DatasourceResponses.Add(new DatasourceResponse(id, QueryResultState.Complete, null));
        }

        public void Update()
        {
            this.RespondingDatasources = this.DatasourceResponses.Select(x => x.DatasourceID).ToArray();

            int fail = this.DatasourceResponses.Where(x => x.Result == QueryResultState.Failed).Count();
            int success = this.DatasourceResponses.Where(x => x.Result == QueryResultState.Complete).Count();

            if (fail == 0)
            {
                OverallResult = QueryResultState.Complete;
            }
            else if (success == 0)
            {
                OverallResult = QueryResultState.Failed;
            }
            else
            {
                OverallResult = QueryResultState.CompleteWithPartialFailure;
            }
        }

        public static QueryResult CreateValidationFailure()
        {
            return new QueryResult
            {
                OverallResult = QueryResultState.FailedWithValidationError
            };
        }

        public static QueryResult CreateFailure()
        {
            return new QueryResult
            {
                OverallResult = QueryResultState.Failed
            };
        }
    }
}
