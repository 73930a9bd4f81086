namespace DataAccessLayer.Queries.CommandBuilder.Grouping {
    using System;

    /// <summary>
    /// Groups by a field
    /// </summary>
    public class Grouping : IToken {

        /// <summary>
        /// Field name to group by
        /// </summary>
        public string FieldName { get; set; }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="field"></param>
        public Grouping(String field) {
            FieldName = field;
        }

        /// <summary>
        /// Returns the CMD string for this grouping
        /// </summary>
        /// <returns></returns>
        public string ToTokenString() {
            return FieldName;
        }
    }
}
