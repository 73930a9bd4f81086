namespace DataAccessLayer.Queries.CommandBuilder.Conditions {
    using System;

    /// <summary>
    /// Conditional junction between two params
    /// </summary>
    public class ParameterJoin : IToken {

        /// <summary>
        /// Operator
        /// </summary>
        public ParameterOperator JoinOperator { get; set; }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="op"></param>
        public ParameterJoin( ParameterOperator op ) {
            JoinOperator = op;
        }

        /// <summary>
        /// Returns the cmd token string
        /// </summary>
        /// <returns></returns>
        public string ToTokenString() {
            return EqualityToString();
        }

        /// <summary>
        /// Returns the CMD string representing the conditional junction
        /// </summary>
        /// <returns></returns>
        private string EqualityToString() {
            String output = string.Empty;
            switch ( JoinOperator ) {
                case ParameterOperator.And:
                    output = " AND ";
                    break;
                case ParameterOperator.Or:
                    output = " OR ";
                    break;
            }
            return output;
        }
    }
}
