namespace DataAccessLayer.Queries.CommandBuilder.Conditions {
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// Collection of Parameters
    /// </summary>
    public class ParameterCollection : CollectionBase {

        /// <summary>
        /// Adds a parameter
        /// </summary>
        public void AddParameter( String field, EqualityOperator fieldOp ) {
            AddToken( new Parameter( field, fieldOp ) );
        }

        /// <summary>
        /// Adds a parameter with named field parameter
        /// </summary>
        public void AddParameter( String field, EqualityOperator fieldOp, String namedFieldParam ) {
            AddToken(new Parameter(field,fieldOp,namedFieldParam));
        }

        /// <summary>
        /// Adds a ParameterJoin with the given operator
        /// </summary>
        public void AddParameter( ParameterOperator joinOp ) {
            AddToken( new ParameterJoin( joinOp ) );
        }

        /// <summary>
        /// Opens a parameter group
        /// </summary>
        public void StartParameterGrouping() {
            AddToken( new ParameterGrouping() );
        }

        /// <summary>
        /// Closes a parameter group
        /// </summary>
        public void EndParameterGrouping() {
            AddToken( new ParameterGrouping( false ) );
        }

        /// <summary>
        /// Links a set of parameters together based on a parameter join operator
        /// </summary>
        public void LinkParameters( ParameterOperator joinOp = ParameterOperator.And ) {
            List<IToken> replacementTokens = new List<IToken>();
            for ( int i = 0; i < Tokens.Count; i++ ) {
                replacementTokens.Add( Tokens[i] );

                // Add a parameter join operator 
                if ( i < Tokens.Count - 1 ) {
                    replacementTokens.Add( new ParameterJoin( joinOp ) );
                }

            }
            Tokens = replacementTokens;
        }
    }
}
