namespace DataAccessLayer.Queries.CommandBuilder.Ordering {
    using DataAccessLayer.Queries.CommandBuilder;
    using System;

    /// <summary>
    /// A collection of ordering
    /// </summary>
    public class OrderingCollection : CollectionBase {

        /// <summary>
        /// Adds a ordering
        /// </summary>
        /// <param name="fieldName"></param>
        /// <param name="sortOrder"></param>
        public void AddOrdering( String fieldName, SortOrder sortOrder = SortOrder.Ascending ) {
            AddToken( new Order( fieldName, sortOrder ) );
        }

        /// <summary>
        /// Returns the CMD string
        /// </summary>
        /// <returns></returns>
        public override string ToString() {
            return ToCollectionStringCommaSep();
        }
    }
}
