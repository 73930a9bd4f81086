using System;

namespace DataAccessLayer.Models.QueueObjects.QueryOperations
{
    /// <summary>
    /// Defines a Query POCO that describes a query that a user with to process over selected datasources, includes time based querys through configuring "Start" and "End" parameters
    /// </summary>
    public interface IQuery
    {
        /// <summary>
        /// SQL command to execute over datasources
        /// </summary>
        string Command { get; set; }

        /// <summary>
        /// Additional parameterisation will be passed via this object
        /// </summary>
        object Params { get; set; }

        /// <summary>
        /// OPTIONAL (Datasource must be in non-limit based mode): Datasources to target Query to ignore the time based querying method. (Time window is ignored, datasources defined in this variable are blindly queried without any regards to date range)
        /// </summary>
        int[] Datasources { get; set; }

        /// <summary>
        /// Date to start query from (if either start or end are not set, Query object rolls down into a full window query that is executed against all datasources, optimising performance, specify one field only to scope the query at the min / max time values
        /// </summary>
        DateTime Start { get; set; }

        /// <summary>
        /// Date to end query at (whilst either start or end are not set, Query object rolls down into a full window query that is executed against all datasources, optimising performance, specify one field only to scope the query at the min / max time values)
        /// </summary>
        DateTime End { get; set; }

        /// <summary>
        /// Define a binding type (otherwise the queue object returns a list of dynamic objects ---- using params was the cleanest solution I could come up with. 
        /// </summary>
        Type BindingType { get; set; }

        /// <summary>
        /// Optional. If set on a query, tells the result passthrough on the data layer to process statistical object insertions. This allows for faster operating queries
        /// </summary>
        bool EnableStatReporting { get; set; }

        /// <summary>
        /// Returns true if the query is based on a non date window basis
        /// </summary>
        bool UseDynamicDatasources();

        /// <summary>
        /// Returns the overall result from the query
        /// </summary>
        ResultCallbackDelegate QueryCallback { get; set; }

        /// <summary>
        /// If set the query will only return the first object of each datasource, or (N) for N datasources
        /// </summary>
        int Limit { get; set; }
    }
}
