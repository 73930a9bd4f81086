using DataAccessLayer.Models.Queries;
using System;

namespace DataAccessLayer.Models.QueueObjects.QueryOperations
{
    /// <summary>
    /// Represents a response from a datasource for this particular operation.
    /// </summary>
    public class DatasourceResponse
    {
        public int DatasourceID { get; set; }

        public QueryResultState Result { get; set; }

        public Exception Failure { get; set; }

        public DatasourceResponse(int id, QueryResultState state, Exception failure = null)
        {
            DatasourceID = id;
            Result = state;
            Failure = failure;
        }
    }

}
