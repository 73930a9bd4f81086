namespace DataAccessLayer.Queries.CommandBuilder.Ordering {
    using System;

    /// <summary>
    /// Construct to hold field and order sequence to how to for ordering of results
    /// </summary>
    public class Order : IToken {

        /// <summary>
        /// Field name to use when sorting
        /// </summary>
        public string FieldName { get; set; }

        /// <summary>
        /// Sorting direction
        /// </summary>
        public SortOrder SortingOrder { get; set; }

        /// <summary>
        /// Constructor
        /// </summary>
        public Order() {
            SortingOrder = SortOrder.Ascending;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="field"></param>
        /// <param name="op"></param>
        public Order( String field, SortOrder op ) {
            FieldName = field;
            SortingOrder = op;
        }

        /// <summary>
        /// Returns the CMD string for this instance
        /// </summary>
        /// <returns></returns>
        public string ToTokenString() {
            return $"{FieldName} {SortOrderToString()}";
        }

        /// <summary>
        /// Converts a SortOrder enum to a CMD string
        /// </summary>
        /// <returns></returns>
        private string SortOrderToString() {
            string output = string.Empty;
            switch ( SortingOrder ) {
                case SortOrder.Ascending:
                    output = "ASC";
                    break;
                case SortOrder.Descending:
                    output = "DESC";
                    break;
            }
            return output;
        }
    }
}
