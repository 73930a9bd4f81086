namespace DataAccessLayer.Queries.ComplexQueries {
    using DataAccessLayer.Exceptions.Queries;
    using Dapper;
    using System;
    using System.Collections.Generic;
    using System.Linq;

    /// <summary>
    /// Class store for querying use dependent on provider
    /// </summary>
    public class ComplexQuery {

        /// <summary>
        /// Generic key
        /// </summary>
        static String GenericCommandKey = "Generic";

        /// <summary>
        /// Name of command from SQL Store
        /// </summary>
        public String QueryProcedureName { get; set; }

        /// <summary>
        /// Command dictionary
        /// </summary>
        public Dictionary<String, String> Commands { get; private set; }

        /// <summary>
        /// Construct with given name
        /// </summary>
        /// <param name="queryName"></param>
        public ComplexQuery( String queryName ) {
            QueryProcedureName = queryName;
            Commands = new Dictionary<String, String>();
        }

        /// <summary>
        /// Adds a generic command
        /// </summary>
        /// <param name="command"></param>
        public void AddGenericCommand( String command ) {
            if ( String.IsNullOrEmpty( command ) ) {
                throw new ArgumentNullException( "command", "Generic command must be not null or empty" );
            }
            Commands.Add( GenericCommandKey, command );
        }

        /// <summary>
        /// Adds a provider dependent command
        /// </summary>
        /// <param name="command"></param>
        /// <param name="provider"></param>
        public void AddProviderCommand( String command, String provider ) {
            if ( String.IsNullOrEmpty( command ) || String.IsNullOrEmpty( provider ) ) {
                throw new ArgumentNullException( "command", "Provider and command must be not null or empty" );
            }
            Commands.Add( provider, command );
        }

        /// <summary>
        /// Returns true if contains provider command
        /// </summary>
        /// <param name="provider"></param>
        /// <returns></returns>
        public Boolean ContainsProviderCommand( String provider ) {
            return Commands.ContainsKey( provider );
        }

        /// <summary>
        /// Gets the command for a provider, or generic if no provider is found, throws exceptions if not
        /// </summary>
        /// <param name="provider"></param>
        /// <returns></returns>
        public String GetCommand( String provider ) {
            String command = String.Empty;
            // Try to get provider specific, else fallback to Generic command, if not Throw exception
            if ( !Commands.TryGetValue( provider, out command ) && !Commands.TryGetValue( GenericCommandKey, out command ) ) {
                throw new ProviderQueryNotFound(provider);
            }
            return command;
        }

        /// <summary>
        /// Validates a query
        /// </summary>
        /// <returns></returns>
        public bool IsValid() {
            return Commands.ContainsKey( GenericCommandKey ) && !String.IsNullOrEmpty( QueryProcedureName );
        } 
    }
}
