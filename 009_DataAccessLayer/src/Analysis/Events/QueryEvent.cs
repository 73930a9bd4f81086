using System.Reflection;

namespace DataAccessLayer.Analysis.Events
{
    /// <summary>
    /// Identifies that a query has been ran to the caller
    /// </summary>
    [Obfuscation(Exclude = true, ApplyToMembers = true)]
    public class QueryEvent : EventBase
    {
        /// <summary>
        /// SQL Command that was ran successfully
        /// </summary>
        public string SQLCommand { get; set; }

        /// <summary>
        /// Duration of overall operation
        /// </summary>
        public long ExecutionInMS { get; set; }

        /// <summary>
        /// Identifies number of datasources involved in query
        /// </summary>
        public int NumberOfResponders { get; set; }
        /// <summary>
        /// Number of rows returned for the given query
        /// </summary>
        public int RowCount { get; set; }

        /// <summary>
        /// Identifies that a query has been ran, with its statistics
        /// </summary>
        public QueryEvent(string command, long executionTime, int responders, int rowCount)
            : base(EventType.QueryCompleted)
        {
            SQLCommand = command;
            ExecutionInMS = executionTime;
            NumberOfResponders = responders;
            RowCount = rowCount;
        }
    }
}
