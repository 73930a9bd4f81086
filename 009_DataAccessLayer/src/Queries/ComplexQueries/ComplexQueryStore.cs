namespace DataAccessLayer.Queries.ComplexQueries {
    using DataAccessLayer.Exceptions.Queries;
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// Complex Query Store
    /// </summary>
    public static class ComplexQueryStore {

        /// <summary>
        /// Procedure store
        /// </summary>
        private static Dictionary<String, ComplexQuery> Procedures { get; set; }

        /// <summary>
        /// Static Constructor.
        /// </summary>
        static ComplexQueryStore() {
            Procedures = new Dictionary<String, ComplexQuery>();
        }

        /// <summary>
        /// Adds a procedure throws exceptions, cannot call until QueryStore has been filled
        /// </summary>
        public static void AddProcedure( ComplexQuery query ) {
            // Check for valid query
            if ( !query.IsValid() ) {
                throw new ComplexQueryNotValid( query.QueryProcedureName );
            }
            // Remove if already in the list
            if ( Procedures.ContainsKey( query.QueryProcedureName ) ) {
                RemoveProcedures( query.QueryProcedureName );
            }
            Procedures.Add( query.QueryProcedureName, query );
        }

        /// <summary>
        /// Removes a procedures
        /// </summary>
        public static void RemoveProcedures( string queryName ) {
            if ( Procedures.ContainsKey( queryName ) ) {
                Procedures.Remove( queryName );
            }
        }

        /// <summary>
        /// Try to get a query
        /// </summary>
        public static Boolean TryGetProcedure( String queryName, out ComplexQuery query ) {
            return Procedures.TryGetValue( queryName, out query );
        }

        /// <summary>
        /// Gets thr procedures count
        /// </summary>
        /// <returns></returns>
        public static int ProcedureCount() {
            return Procedures.Count;
        }
    }
}
