namespace DataAccessLayer.Models.Schema {
    using DataAccessLayer.Queries.CommandBuilder.Conditions;
    using DataAccessLayer.Queries.CommandBuilder.Ordering;
    using System;
    using System.Collections.Generic;
    using System.Linq;

    /// <summary>
    /// Represents the set of tables in a database connection, only tested on sqlite3
    /// </summary>
    public class Schema : IEquatable<Schema> {

        /// <summary>
        /// Dictionary of tables in the database
        /// </summary>
        public Dictionary<string, Table> Tables { get; set; }

        /// <summary>
        /// Collection of indexes
        /// </summary>
        public Dictionary<string, Index> Indexes { get; set; }

        /// <summary>
        /// Collection of foreign key reference columns
        /// </summary>
        public List<ForeignKey> ForeignKeys { get; set; }

        /// <summary>
        /// Constructor
        /// </summary>
        public Schema() {
            Tables = new Dictionary<string, Table>();
            ForeignKeys = new List<ForeignKey>();
            Indexes = new Dictionary<string, Index>();
        }

        /// <summary>
        /// Add a table to the schema
        /// </summary>
        public void AddTable( string tableName ) {
            Tables.Add( tableName, new Table( tableName ) );
        }

        /// <summary>
        /// Add a table with internal columns to the schema
        /// </summary>
        public void AddTable( Table table ) {
            Tables.Add( table.Name, table );
        }
        /// <summary>
        /// Return a table by its name, not found ret null;
        /// </summary>
        /// <param name="tableName"></param>
        /// <returns></returns>
        public Table GetTableByName( string tableName ) {
            Table table;

            if ( Tables.TryGetValue( tableName, out table ) ) {
                return table;
            }

            return null;
        }

        /// <summary>
        /// Returns the primary key associated with the given table, null if not found
        /// </summary>
        /// <param name="tableName"></param>
        /// <returns></returns>
        public Index GetPrimaryKeyForTable( string tableName ) {
            return Indexes.Values.Where( x => x.Table == tableName && x.IsPrimaryKey() ).FirstOrDefault();
        }

        /// <summary>
        /// Returns the indexes associated with the given table, empty enumerable if not found
        /// </summary>
        /// <param name="tableName"></param>
        /// <returns></returns>
        public IEnumerable<Index> GetIndexesForTable( string tableName ) {
            return Indexes.Values.Where( x => x.Table == tableName && !x.IsPrimaryKey() );
        }

        /// <summary>
        /// Return all indexes
        /// </summary>
        /// <returns></returns>
        public IEnumerable<Index> GetAllIndexes() {
            return Indexes.Values.Where( x => !x.IsPrimaryKey() );
        }

        /// <summary>
        /// Returns a list of tables names
        /// </summary>
        /// <returns></returns>
        public IEnumerable<String> GetAllTableNames() {
            return Tables.Values.Select( x => x.Name );
        }

        /// <summary>
        /// Returns the foreign keys associated with the given table, empty enumerable if not found
        /// </summary>
        /// <param name="tableName"></param>
        /// <returns></returns>
        public IEnumerable<ForeignKey> GetForeignKeysForTable( string tableName ) {
            return ForeignKeys.Where( x => x.Table == tableName );
        }

        /// <summary>
        /// Returns true if contains a table (but may not have the same columns)
        /// </summary>
        /// <param name="tableName"></param>
        /// <returns></returns>
        public bool ContainsTable( String tableName ) {
            return Tables.ContainsKey( tableName );
        }

        /// <summary>
        /// Adds a foreign key to the schema
        /// </summary>
        public void AddForeignKey( String tableOn, String fieldOn, String tableTo, String fieldTo, String constraintId ) {
            ForeignKeys.Add( new ForeignKey( tableOn, fieldOn, tableTo, fieldTo, constraintId ) );
        }

        /// <summary>
        /// Adds an index to the schema
        /// </summary>
        public void AddIndex( Index index ) {
            Indexes.Add( index.Name, index );
        }

        /// <summary>
        /// Adds an index to the schema using constraint and table/field names
        /// </summary>
        public void AddIndex( String tableOn, String fieldOn, String constraintId ) {
            AddIndex( new Index( constraintId, tableOn, fieldOn ) );
        }

        /// <summary>
        /// Returns a list of related tables, based on having a foreign key constraint linking table to the schema
        /// </summary>
        /// <param name="tableName"></param>
        /// <returns></returns>
        public IEnumerable<Table> GetRelatedTablesForTable( String tableName ) {
            IEnumerable<String> foreignKeyTables = GetForeignKeysForTable( tableName ).Select( x => x.ToTable );
            return Tables.Values.Where( x => foreignKeyTables.Contains( x.Name ) );
        }

        /// <summary>
        /// Returns true if no tables/indexes/constraints are present
        /// </summary>
        /// <returns></returns>
        public bool IsEmpty() {
            return Tables.Count == 0 && Indexes.Count == 0 && ForeignKeys.Count == 0;
        }

        /// <summary>
        /// Validates that all foriegn keys link to tables and columns that do exist
        /// </summary>
        /// <returns></returns>
        public bool ValidateForeignKeys() {
            foreach ( var key in this.ForeignKeys ) {
                Table tableFrom = GetTableByName( key.Table );
                Table tableTo = GetTableByName( key.ToTable );
                if ( tableFrom == null || tableTo == null ) {
                    return false;
                }
                Column columnFrom = tableFrom.GetColumnByName( key.Column );
                Column columnTo = tableTo.GetColumnByName( key.ToColumn );
                if ( columnFrom == null || columnTo == null ) {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Tests equality to another object
        /// </summary>
        /// <param name="other"></param>
        /// <returns></returns>
        public bool Equals( Schema other ) {
            if ( other == null ) {
                return false;
            }

            // Tables
            List<Table> tableOrderedByTable = Tables.Values.OrderBy( x => x.Name ).ToList();
            IEnumerable<Table> otherOrderedByTable = other.Tables.Values.OrderBy( x => x.Name ).ToList();

            // Indexes
            List<Index> tableOrderedByIndex = Indexes.Values.OrderBy( x => x.Table ).ThenBy( x => x.Column ).ToList();
            IEnumerable<Index> otherOrderedByIndex = other.Indexes.Values.OrderBy( x => x.Table ).ThenBy( x => x.Column ).ToList();

            // Check table lists and index lists are same
            bool matchTables = tableOrderedByTable.SequenceEqual( otherOrderedByTable );
            bool matchIndex = tableOrderedByIndex.SequenceEqual( otherOrderedByIndex );
            bool matchForeignKeys = ForeignKeys.SequenceEqual( other.ForeignKeys );

            return matchTables && matchIndex && matchForeignKeys;
        }

        /// <summary>
        /// Returns true if this object is equal to other
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public override bool Equals( object obj ) {
            return Equals( obj as Schema );
        }

        /// <summary>
        /// Gets hash codes for equality testing
        /// </summary>
        /// <returns></returns>
        public override int GetHashCode() {
            return Tables.GetHashCode() ^ Indexes.GetHashCode() ^ ForeignKeys.GetHashCode();
        }
    }
}
