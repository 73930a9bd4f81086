namespace DataAccessLayer.Queries.CommandBuilder.Conditions {
    using System;

    /// <summary>
    /// Creates a grouping of parameters
    /// </summary>
    public class ParameterGrouping : IToken {

        /// <summary>
        /// Desiginates when grouping starts
        /// </summary>
        public Boolean IsStartOfGroup { get; set; }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="start"></param>
        public ParameterGrouping( Boolean start = true ) {
            IsStartOfGroup = start;
        }

        /// <summary>
        /// Returns the CMD strings
        /// </summary>
        /// <returns></returns>
        public string ToTokenString() {
            return IsStartOfGroup ? "(" : ")";
        }
    }
}
