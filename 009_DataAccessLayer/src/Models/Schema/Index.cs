namespace DataAccessLayer.Models.Schema {
    using System;

    public class Index : IEquatable<Index> {

        /// <summary>
        /// Key types
        /// </summary>
        public enum IndexType {
            Primary = 0,
            PrimaryAuto = 1,
            UniqueIndex = 2,
            NonUniqueIndex = 3
        }

        /// <summary>
        /// Key name
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Table name
        /// </summary>
        public string Table { get; set; }

        /// <summary>
        /// Column
        /// </summary>
        public string Column { get; set; }

        /// <summary>
        /// Constraint type
        /// </summary>
        public IndexType ConstraintType { get; set; }

        /// <summary>
        /// Default constructor
        /// </summary>
        public Index() {
            this.ConstraintType = IndexType.NonUniqueIndex;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="name"></param>
        /// <param name="table"></param>
        /// <param name="column"></param>
        public Index( string name, string table, string column ) {
            this.ConstraintType = IndexType.NonUniqueIndex;
            this.Name = name;
            this.Table = table;
            this.Column = column;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="name"></param>
        /// <param name="table"></param>
        /// <param name="column"></param>
        /// <param name="indexType"></param>
        public Index( string name, string table, string column, IndexType indexType ) {
            this.ConstraintType = indexType;
            this.Name = name;
            this.Table = table;
            this.Column = column;
        }

        /// <summary>
        /// Returns artifical constraint name
        /// </summary>
        /// <returns></returns>
        public string GetArtificialName() {
            return $"{Table}_{Name}";
        }

        /// <summary>
        /// Returns true if unique
        /// </summary>
        /// <returns></returns>
        public bool IsUnique() {
            return !( ConstraintType == IndexType.NonUniqueIndex );
        }

        /// <summary>
        /// Returns true if a primary key
        /// </summary>
        /// <returns></returns>
        public bool IsPrimaryKey() {
            return ConstraintType == IndexType.Primary || ConstraintType == IndexType.PrimaryAuto;
        }

        /// <summary>
        /// Returns true if a primary key with auto 
        /// </summary>
        /// <returns></returns>
        public bool IsPrimaryKeyAutoIncrement() {
            return ConstraintType == IndexType.PrimaryAuto;
        }
        
        /// <summary>
        /// Tests equality to another object
        /// </summary>
        /// <param name="other"></param>
        /// <returns></returns>
        public bool Equals(Index other ) {
            if ( other == null ) {
                return false;
            }
            return this.Table == other.Table 
                && this.Column == other.Column 
                && this.ConstraintType == other.ConstraintType;
        }

        /// <summary>
        /// Gets hash codes for equating
        /// </summary>
        /// <returns></returns>
        public override int GetHashCode() {
            return Table.GetHashCode() ^ Column.GetHashCode() ^ ( (int)ConstraintType );
        }

        /// <summary>
        /// Returns true if this object is equal to other
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public override bool Equals( object obj ) {
            return Equals( obj as Index );
        }
    }
}
