namespace DataAccessLayer.Queries.CommandBuilder.Grouping {
    using DataAccessLayer.Queries.CommandBuilder;
    using System;

    /// <summary>
    /// A collection of groupings
    /// </summary>
    public class GroupingCollection : CollectionBase {

        /// <summary>
        /// Adds a grouping
        /// </summary>
        /// <param name="fieldName"></param>
        public void AddGrouping( String fieldName ) {
            AddToken( new Grouping( fieldName ) );
        }

        /// <summary>
        /// Returns CMD string of the collection
        /// </summary>
        /// <returns></returns>
        public override string ToString() {
            return ToCollectionStringCommaSep();
        }
    }
}
