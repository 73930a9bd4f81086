namespace DataAccessLayer.Models.Schema {
    using System;
    using System.Linq;

    /// <summary>
    /// Foriegn key type
    /// </summary>
    public class ForeignKey : IEquatable<ForeignKey> {

        /// <summary>
        /// ID of the key constraint
        /// </summary>
        public string ConstraintID { get; set; }

        /// <summary>
        /// Table from
        /// </summary>
        public string Table { get; set; }

        /// <summary>
        /// Column from
        /// </summary>
        public string Column { get; set; }

        /// <summary>
        /// Table to
        /// </summary>
        public string ToTable { get; set; }

        /// <summary>
        /// Column to
        /// </summary>
        public string ToColumn { get; set; }

        /// <summary>
        /// Constructor
        /// </summary>
        public ForeignKey() {
            
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="tableOn"></param>
        /// <param name="fieldOn"></param>
        /// <param name="tableTo"></param>
        /// <param name="fieldTo"></param>
        /// <param name="constraintID"></param>
        public ForeignKey(string tableOn, string fieldOn, string tableTo, string fieldTo, string constraintID ) {
            this.Table = tableOn;
            this.Column = fieldOn;
            this.ToTable = tableTo;
            this.ToColumn = fieldTo;
            this.ConstraintID = constraintID;
        }

        /// <summary>
        /// Tests equality to another object
        /// </summary>
        /// <param name="other"></param>
        /// <returns></returns>
        public bool Equals( ForeignKey other ) {
            if ( other == null ) {
                return false;
            }
            return this.ConstraintID == other.ConstraintID && this.Table == other.Table
                && this.Column == other.Column && this.ToTable == other.ToTable
                && this.ToColumn == other.ToColumn;
        }
    }
}
