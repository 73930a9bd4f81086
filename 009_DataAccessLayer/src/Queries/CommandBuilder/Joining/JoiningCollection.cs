namespace DataAccessLayer.Queries.CommandBuilder.Joining {
    using DataAccessLayer.Queries.CommandBuilder;
    using System;

    /// <summary>
    /// A collection of joinings
    /// </summary>
    public class JoiningCollection : CollectionBase {

        /// <summary>
        /// Adds a joining
        /// </summary>
        public void AddJoining( String tablename, String leftCondition, String rightCondition, JoinType joinType = JoinType.Innerjoin ) {
            AddToken( new Join( tablename, joinType, leftCondition, rightCondition ) );
        }

        /// <summary>
        /// Returns the CMD string of the collection.
        /// </summary>
        /// <returns></returns>
        public override string ToString() {
            return ToCollectionStringFlat();
        }
    }
}
