/*
 * Reads the structure of a SQL Server database into a Schema: table, column and index names come
 * from the ADO.NET metadata collections of GetSchema, while foreign keys and the primary, identity
 * and unique flags of indexes come from queries on the sys catalog views. The constructor runs the
 * whole read at once. Step order matters, since columns are attached to tables already added, and
 * index columns and index details look up entries by name in Schema.Indexes. It also maps between
 * SQLDatatypes and SQL Server type names.
 */
using DataAccessLayer.Connection.Abstraction.SchemaParsers.DTO;
using DataAccessLayer.Models.Schema;
using System;
using System.Data.SqlClient;

namespace DataAccessLayer.Connection.Abstraction
{
    public class SQLServerSchemaParser : SchemaParserBase, ISchemaParser
    {
        private SqlConnection Connection { get; set; }
        /// <summary>
        /// Runs the catalog queries for foreign keys and index details.
        /// </summary>
        private SQLRepository Repo { get; set; }

        public SQLServerSchemaParser(SqlConnection conn)
        {
            this.Connection = conn;
            this.Repo = new SQLRepository();
            GenerateSchema();
        }
        /// <summary>
        /// Replaces Schema with a fresh one on each call, so rerunning it rebuilds from the
        /// database instead of merging.
        /// </summary>
        public void GenerateSchema()
        {
            this.Schema = new Schema();
            GetTables();
            GetColumns();
            GetForeignKeys();
            GetIndexes();
            GetExtendedConstraintInfo();
        }
      
        private void GetTables()
        {
            var table = this.Connection.GetSchema("Tables");
            var tables = ParseDatatable(table);

            foreach (var t in tables)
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

                    // Each column is added under its table's entry; the metadata type name, such
                    // as nvarchar, is reduced to a SQLDatatypes value by ParseDataTypes.
                    this.Schema.Tables[tablename].AddColumn(columnname, ParseDataTypes(columntype));
                }
            }
        }
        private void GetIndexes()
        {
            var table = this.Connection.GetSchema("Indexes");
            var columns = ParseDatatable(table);

            foreach (var t in columns)
            {
                // This collection uses lower-case keys; each index is added with an empty column
                // that GetIndexesColumns fills in.
                if (t.ContainsKey("constraint_name"))
                {
                    var indexname = t.Value<string>("constraint_name");
                    var tablename = t.Value<string>("table_name");

                    Index index = new Index(indexname,tablename, string.Empty);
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
                if (t.ContainsKey("constraint_name"))
                {
                    var indexname = t.Value<string>("constraint_name");
                    var columnname = t.Value<string>("column_name");



                    // For an index over several columns each row overwrites Column, so the last
                    // column row returned is the one kept.
                    this.Schema.Indexes[indexname].Column = columnname;                   
                }
            }
        }
        private void GetForeignKeys()
        {
            // Returns one row per foreign-key column pair; the aliases match the
            // SQLServerForeignKeys property names.
            string query = @"SELECT f.name AS 'Name', 
                           OBJECT_NAME(f.parent_object_id) AS 'Table', 
                           COL_NAME(fc.parent_object_id, fc.parent_column_id) AS 'Column', 
                           OBJECT_NAME (f.referenced_object_id) AS 'RefTable', 
                           COL_NAME(fc.referenced_object_id, fc.referenced_column_id) AS 'RefColumn' 
                        FROM sys.foreign_keys AS f 
                        INNER JOIN sys.foreign_key_columns AS fc 
                            ON f.OBJECT_ID = fc.constraint_object_id";
            var keys = this.Repo.ExecuteQuery<SQLServerForeignKeys>(this.Connection, query, null);
            if (keys != null)
            {
                foreach (var key in keys)
                {                    
                    this.Schema.AddForeignKey(key.Table, key.Column, key.RefTable, key.RefColumn, key.Name);
                }
            }
        }
        private void GetExtendedConstraintInfo()
        {
            // Limited to objects in the dbo schema through the @schema parameter; one row per
            // index column, carrying the index's primary and unique flags and the column's
            // identity flag.
            var query = @"SELECT
	                        i.name as 'Name',
	                        i.type_desc as 'Type',
	                        i.is_primary_key as 'PrimaryKey',
	                        i.is_unique as 'Unique',
	                        i.name as 'Table',
	                        col.name as 'Column',
							col.is_identity as 'Identity'
                        FROM sys.indexes i
                        INNER JOIN sys.index_columns ic ON  i.object_id = ic.object_id and i.index_id = ic.index_id 
                        INNER JOIN sys.columns col ON ic.object_id = col.object_id and ic.column_id = col.column_id 
                        INNER JOIN sys.objects o ON i.object_id = o.object_id
                        WHERE SCHEMA_NAME(o.schema_id)  = @schema";
            var keys = this.Repo.ExecuteQuery<SQLServerIndexDetails>(this.Connection, query, new { schema = "dbo" });
            if (keys != null)
            {
                foreach (var key in keys)
                {
                    var name = key.Name;
                    // A primary key on an identity column becomes PrimaryAuto, on any other column
                    // Primary, and a unique non-primary index UniqueIndex; other indexes keep
                    // their type. Rows sharing an index name are applied in turn, so a later row's
                    // result replaces an earlier one.
                    if (key.PrimaryKey && !key.Identity)
                    {
                        this.Schema.Indexes[name].ConstraintType = Index.IndexType.Primary;
                    }
                    else if (key.PrimaryKey && key.Identity)
                    {
                        this.Schema.Indexes[name].ConstraintType = Index.IndexType.PrimaryAuto;
                    }
                    else if (key.Unique)
                    {
                        this.Schema.Indexes[name].ConstraintType = Index.IndexType.UniqueIndex;
                    }
                }
            }
           
        }
        /// <summary>
        /// Maps each SQLDatatypes value to the type used in generated DDL; Text and any unlisted
        /// value become NVARCHAR(MAX), and Binary becomes VARBINARY(MAX).
        /// </summary>
        public override string DatatypeToString(SQLDatatypes type)
        {
            switch (type)
            {
                case SQLDatatypes.Integer:
                    return "INT";
                case SQLDatatypes.LongInteger:
                    return "BIGINT";
                case SQLDatatypes.Datetime:
                    return "DATETIME";
                case SQLDatatypes.Binary:
                    return "VARBINARY(MAX)";
                case SQLDatatypes.Float:
                    return "FLOAT";
                default:
                    return "NVARCHAR(MAX)";
            }
        }
        
        /// <summary>
        /// The reverse mapping, case-insensitive through ToLower. Unlisted names fall to Text, so
        /// decimal or bit reads as Text, and a column created as NVARCHAR(MAX) reports nvarchar and
        /// also comes back as Text.
        /// </summary>
        public override SQLDatatypes ParseDataTypes(string dataType)
        {
            switch (dataType.ToLower())
            {               
                case "integer":
                case "int":
                    return SQLDatatypes.Integer;
                case "bigint":
                    return SQLDatatypes.LongInteger;
                case "varbinary":
                    return SQLDatatypes.Binary;
                case "float":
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
