/*
 * Reads a SQLite database's tables, columns, foreign keys and indexes into a Schema using only the
 * connection's GetSchema metadata collections, and maps between SQLDatatypes and SQLite type
 * names. The constructor builds everything immediately. Columns are read before indexes because
 * GetIndexesColumns checks a key column's data type to decide whether a primary key is
 * auto-assigned.
 */
using DataAccessLayer.Models.Schema;
using System;
using System.Data.SQLite;

namespace DataAccessLayer.Connection.Abstraction
{
    public class SQLiteSchemaParser : SchemaParserBase, ISchemaParser
    {
        SQLiteConnection Connection { get; set; }
        public SQLiteSchemaParser(SQLiteConnection conn)
        {
            this.Connection = conn;
            GenerateSchema();
        }
        /// <summary>
        /// Starts from a new Schema, so each call discards what was read before.
        /// </summary>
        public void GenerateSchema()
        {
            this.Schema = new Schema();
            GetTables();
            GetColumns();
            GetForeignKeys();
            GetIndexes();
        }      
        private void GetTables()
        {
            var table = this.Connection.GetSchema("Tables");
            var tables = ParseDatatable(table);

            foreach(var t in tables)
            {
                if (t.ContainsKey("TABLE_NAME"))
                {
                    this.Schema.AddTable(t.Value<string>("TABLE_NAME"));
                }
            }
        }
        private void GetColumns()
        {
            var table = this.Connection.GetSchema("Columns");
            var columns = ParseDatatable(table);

            foreach (var t in columns)
            {
                if (t.ContainsKey("TABLE_NAME"))
                {
                    var tablename = t.Value<string>("TABLE_NAME");
                    var columnname = t.Value<string>("COLUMN_NAME");
                    var columntype = t.Value<string>("DATA_TYPE");

                    // The DATA_TYPE text is parsed here, and GetIndexesColumns later relies on
                    // this parsed type for its primary-key check.
                    this.Schema.Tables[tablename].AddColumn(columnname, ParseDataTypes(columntype));                    
                }
            }
        }
        private void GetForeignKeys()
        {
            var table = this.Connection.GetSchema("ForeignKeys");
            var keys = ParseDatatable(table);

            foreach (var t in keys)
            {
                // Only DataObjects carrying both a TABLE_NAME and an FKEY_TO_TABLE entry are used.
                if (t.ContainsKey("TABLE_NAME") && t.ContainsKey("FKEY_TO_TABLE"))
                {
                    var keyname = t.Value<string>("CONSTRAINT_NAME");
                    var tablename = t.Value<string>("TABLE_NAME");
                    // FKEY_FROM_COLUMN holds the referencing column and goes into AddForeignKey's
                    // column position, the same argument order the SQL Server parser uses.
                    var ftable = t.Value<string>("FKEY_FROM_COLUMN");
                    var reftable = t.Value<string>("FKEY_TO_TABLE");
                    var refcolumn = t.Value<string>("FKEY_TO_COLUMN");

                    this.Schema.AddForeignKey(tablename, ftable, reftable, refcolumn, keyname);
                }
            }
        }
        private void GetIndexes()
        {
            var table = this.Connection.GetSchema("Indexes");
            var columns = ParseDatatable(table);

            foreach (var t in columns)
            {
                if (t.ContainsKey("INDEX_NAME"))
                {
                    var name = t.Value<string>("INDEX_NAME");
                    var tablename = t.Value<string>("TABLE_NAME");
                    // PRIMARY_KEY is tested first, so an index flagged both primary and unique
                    // becomes Primary; one with neither flag keeps Index's default type.
                    var primary_key = t.Value<bool>("PRIMARY_KEY");
                    var unique = t.Value<bool>("UNIQUE");

                    // Created with an empty column name, which GetIndexesColumns fills in.
                    var index = new Index(name, tablename, "");
                    if (primary_key)
                    {
                        index.ConstraintType = Index.IndexType.Primary;
                    }
                    else if (unique)
                    {
                        index.ConstraintType = Index.IndexType.UniqueIndex;
                    }
                    

                    this.Schema.AddIndex(index);
                }
            }
            GetIndexesColumns();
        }
        private void GetIndexesColumns()
        {
            var table = this.Connection.GetSchema("IndexColumns");
            var columns = ParseDatatable(table);

            foreach (var t in columns)
            {
                if (t.ContainsKey("INDEX_NAME"))
                {
                    var indexname = t.Value<string>("INDEX_NAME");
                    var columnname = t.Value<string>("COLUMN_NAME");

                    // Column rows for indexes missing from Schema.Indexes are skipped instead of
                    // failing the lookup.
                    if (this.Schema.Indexes.ContainsKey(indexname))
                    {
                        this.Schema.Indexes[indexname].Column = columnname;
                        // A primary key on an INTEGER column is treated as PrimaryAuto, since in
                        // SQLite an INTEGER PRIMARY KEY aliases the rowid and is assigned
                        // automatically when no value is given.
                        if (this.Schema.Indexes[indexname].ConstraintType == Index.IndexType.Primary)
                        {
                            var table_name = this.Schema.Indexes[indexname].Table;
                            if (this.Schema.GetTableByName(table_name).GetColumnByName(columnname).DataType == SQLDatatypes.Integer)
                            {
                                this.Schema.Indexes[indexname].ConstraintType = Index.IndexType.PrimaryAuto;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// SQLite has a single integer storage class, so Integer and LongInteger both become
        /// INTEGER; reading it back yields Integer, so LongInteger does not survive a round trip.
        /// </summary>
        public override string DatatypeToString(SQLDatatypes type)
        {
            switch (type)
            {
                case SQLDatatypes.Integer:
                case SQLDatatypes.LongInteger:
                    return "INTEGER";
                case SQLDatatypes.Datetime:
                    return "DATETIME";
                case SQLDatatypes.Binary:
                    return "BLOB";
                case SQLDatatypes.Float:                
                    return "REAL";
                default:
                    return "TEXT";
            }
        }

        /// <summary>
        /// Case-insensitive through ToLower; anything unlisted, bigint and varchar included, parses
        /// as Text.
        /// </summary>
        public override SQLDatatypes ParseDataTypes(string dataType)
        {
            switch (dataType.ToLower())
            {                
                case "integer":
                case "int":
                    return SQLDatatypes.Integer;
                case "blob":
                    return SQLDatatypes.Binary;
                case "real":
                    return SQLDatatypes.Float;
                case "date":
                case "datetime":
                    return SQLDatatypes.Datetime;
                default:
                    return SQLDatatypes.Text;
            }
        }
    }
}
