namespace DataAccessLayer.Queries.CommandBuilder {
    using DataAccessLayer.Queries.CommandBuilder.Fields;
    using DataAccessLayer.Queries.CommandBuilder.Joining;
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// Base class foro token collections
    /// </summary>
    public abstract class CollectionBase {

        /// <summary>
        /// CMD command tokens
        /// </summary>
        protected List<IToken> Tokens { get; set; }

        /// <summary>
        /// Default Constructor
        /// </summary>
        public CollectionBase() {
            Tokens = new List<IToken>();
        }

        /// <summary>
        /// Adds a token to the collection
        /// </summary>
        /// <param name="token"></param>
        protected void AddToken( IToken token ) {
            Tokens.Add( token );
        }

        /// <summary>
        /// Converts all the tokens in the collection to a flat CMD string
        /// </summary>
        /// <returns></returns>
        protected String ToCollectionStringFlat() {
            String output = String.Empty;
            foreach ( IToken token in Tokens ) {
                output += token.ToTokenString();
            }
            return output;
        }

        /// <summary>
        /// Converts all the tokens in the collection to a comma seperated CMD string
        /// </summary>
        /// <returns></returns>
        protected String ToCollectionStringCommaSep() {
            string output = String.Empty;
            for ( int i = 0; i < Tokens.Count; i++ ) {
                output += Tokens[i].ToTokenString();
                if ( i < Tokens.Count - 1 )
                    output += ", ";
            }
            return output;
        }

        /// <summary>
        /// Converts all the tokens in the collection to a flat CMD string
        /// </summary>
        /// <returns></returns>
        public override string ToString() {
            return ToCollectionStringFlat();
        }

    }
}
