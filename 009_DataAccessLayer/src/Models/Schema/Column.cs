namespace DataAccessLayer.Models.Schema {
    using System;
    using System.Linq;

    /// <summary>
    /// Represents a column in a table
    /// </summary>
    public class Column : IEquatable<Column> {

        /// <summary>
        /// Fieldname
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Fields datatype
        /// </summary>
        public SQLDatatypes DataType { get; set; }

        /// <summary>
        /// Empty constructor
        /// </summary>
        public Column() {
            
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="name"></param>
        /// <param name="type"></param>
        public Column( string name, SQLDatatypes type ) {
            Name = name;
            DataType = type;
        }

        /// <summary>
        /// Creates a new column from given properties
        /// </summary>
        /// <param name="name"></param>
        /// <param name="type"></param>
        /// <returns></returns>
        public static Column CreateColumn( string name, SQLDatatypes type ) {
            return new Column() { Name = name, DataType = type };
        }

        /// <summary>
        /// Tests equality to another object
        /// </summary>
        /// <param name="other"></param>
        /// <returns></returns>
        public bool Equals( Column other ) {
            if ( other == null ) {
                return false;
            }
            return Name == other.Name && DataType == other.DataType;
        }

        /// <summary>
        /// Gets hash codes for equating
        /// </summary>
        /// <returns></returns>
        public override int GetHashCode() {
            return Name.GetHashCode() ^ DataType.GetHashCode();
        }

        /// <summary>
        /// Returns true if this object is equal to other
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public override bool Equals( object obj ) {
            return Equals( obj as Column );
        }

    }
}
