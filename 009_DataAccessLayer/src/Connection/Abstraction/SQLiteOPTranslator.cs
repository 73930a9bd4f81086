using DataAccessLayer.Exceptions.Connection;
using DataAccessLayer.Exceptions.Connection.Abstraction;
using DataAccessLayer.Extensions;
using DataAccessLayer.Models.Schema;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Linq;
using System.Text;

namespace DataAccessLayer.Connection.Abstraction
{
    public class SQLiteOPTranslator : DBOpTranslatorBase
    {
        public override string Provider
        {
            get { return "SQLite"; }
        }

        public SQLiteOPTranslator()
        {

        }
        public SQLiteOPTranslator(IDbConnection conn)
        {
            SetConnection(conn);
        }

        public override void GenerateSchema()
        {
            var conn = this.Connection as SQLiteConnection;

            if (conn == null)
            {
                throw new InvalidConnectionTypeException("Connection type is invalid for this translator");
            }

            if (!conn.IsOpen())
            {
                throw new InvalidConnectionTypeException("Connection is not open, tables cannot be generated");
            }

            this.TableParser = new SQLiteSchemaParser(conn);
        }

        private static string QuoteName(string name)
        {
            return "\"" + name.Replace("\"", "\"\"") + "\"";
        }

        private string TableDefinition(string name, IEnumerable<Column> columns, Index primarykey, string keysOf = null)
        {
            var parts = new List<string>();
            foreach (Column col in columns)
            {
                var part = $"{QuoteName(col.Name)} {TableParser.DatatypeToString(col.DataType)}";
                if (primarykey != null && primarykey.Column == col.Name)
                {
                    part += " PRIMARY KEY";
                }
                parts.Add(part);
            }
            if (TargetSchema != null)
            {
                foreach (var key in TargetSchema.GetForeignKeysForTable(keysOf ?? name))
                {
                    parts.Add($"CONSTRAINT {QuoteName(key.ConstraintID)} FOREIGN KEY ({QuoteName(key.Column)}) REFERENCES {QuoteName(key.ToTable)} ({QuoteName(key.ToColumn)})");
                }
            }
            return $"CREATE TABLE {QuoteName(name)} ({string.Join(", ", parts)})";
        }

        public override bool CreateTable(Table table, Index primarykey = null)
        {
            if (this.Schema.ContainsTable(table.Name))
            {
                throw new SchemaObjectArgument($"Table {table.Name} already exists");
            }

            return ExecuteOperation(TableDefinition(table.Name, table.Columns, primarykey));
        }

        public override bool AddColumn(Table sourceTable, Column column)
        {
            if (sourceTable.ContainsColumn(column.Name))
            {
                throw new SchemaObjectArgument($"Table {sourceTable.Name} already contains a column named {column.Name}");
            }

            return ExecuteOperation($"ALTER TABLE {QuoteName(sourceTable.Name)} ADD COLUMN {QuoteName(column.Name)} {TableParser.DatatypeToString(column.DataType)}");
        }

        public override bool RemoveColumn(Table sourceTable, string columnName)
        {
            if (!sourceTable.ContainsColumn(columnName))
            {
                throw new SchemaObjectNotFound(sourceTable.Name, columnName);
            }

            return RebuildTable(sourceTable, sourceTable.Columns.Where(x => x.Name != columnName).ToList(), this.Schema.GetPrimaryKeyForTable(sourceTable.Name));
        }

        public override bool AlterColumn(Table sourceTable, Column column)
        {
            if (!sourceTable.ContainsColumn(column.Name))
            {
                throw new SchemaObjectNotFound(sourceTable.Name, column.Name);
            }

            return RebuildTable(sourceTable, sourceTable.Columns.Select(x => x.Name == column.Name ? column : x).ToList(), this.Schema.GetPrimaryKeyForTable(sourceTable.Name));
        }

        public override bool DeleteTable(Table table)
        {
            if (!this.Schema.ContainsTable(table.Name))
            {
                throw new SchemaObjectArgument($"Table {table.Name} already does not exist");
            }

            return ExecuteOperation($"DROP TABLE {QuoteName(table.Name)}");
        }

        public override bool RenameTable(Table targetTable, string newName)
        {
            if (!this.Schema.ContainsTable(targetTable.Name))
            {
                throw new SchemaObjectArgument($"Table {targetTable.Name} already does not exist");
            }
            if (this.Schema.ContainsTable(newName))
            {
                throw new SchemaObjectArgument($"Table {newName} already exists");
            }

            return ExecuteOperation($"ALTER TABLE {QuoteName(targetTable.Name)} RENAME TO {QuoteName(newName)}");
        }

        public override bool CopyTable(Table sourceTable, string targetName)
        {
            return ExecuteOperation($"CREATE TABLE {QuoteName(targetName)} AS SELECT * FROM {QuoteName(sourceTable.Name)}");
        }

        public override bool CreateIndex(Index index)
        {
            if (index.IsPrimaryKey())
            {
                throw new InvalidConstraintException("Index is of type primary key and cannot be used with CreateIndex");
            }

            return ExecuteOperation($"CREATE {((index.IsUnique()) ? "UNIQUE" : string.Empty)} INDEX {QuoteName(index.Name)} ON {QuoteName(index.Table)} ({QuoteName(index.Column)} ASC)");
        }

        public override bool DeleteIndex(Index index)
        {
            if (index.IsPrimaryKey())
            {
                throw new InvalidConstraintException("Index is of type primary key and cannot be used with DeleteIndex");
            }

            return ExecuteOperation($"DROP INDEX {QuoteName(index.Name)}");
        }

        /// <summary>
        /// SQLite cannot add a primary key to an existing table, so the table is rebuilt with it
        /// </summary>
        public override bool CreatePrimaryKey(Table table, Index primary)
        {
            if (!primary.IsPrimaryKey())
            {
                throw new InvalidConstraintException("Index is not of type primary key and cannot be used with CreateIndex");
            }

            return RebuildTable(table, table.Columns, primary);
        }

        /// <summary>
        /// Recreates a table with new columns / key, keeping the rows of the columns both layouts share and the table's other indexes
        /// </summary>
        private bool RebuildTable(Table table, List<Column> columns, Index primarykey)
        {
            var transaction = StartTrans(this.Connection);
            if (transaction == null)
            {
                throw new TransactionFailure("Transaction could not be created");
            }

            var temporary = table.Name + "_rebuild";
            var shared = string.Join(", ", columns.Where(x => table.ContainsColumn(x.Name)).Select(x => QuoteName(x.Name)));
            var indexes = this.Schema.GetIndexesForTable(table.Name).Where(x => columns.Any(c => c.Name == x.Column)).ToList();

            var statements = new List<string>
            {
                TableDefinition(temporary, columns, primarykey, table.Name),
                $"INSERT INTO {QuoteName(temporary)} ({shared}) SELECT {shared} FROM {QuoteName(table.Name)}",
                $"DROP TABLE {QuoteName(table.Name)}",
                $"ALTER TABLE {QuoteName(temporary)} RENAME TO {QuoteName(table.Name)}"
            };
            statements.AddRange(indexes.Select(x => $"CREATE {((x.IsUnique()) ? "UNIQUE" : string.Empty)} INDEX {QuoteName(x.Name)} ON {QuoteName(table.Name)} ({QuoteName(x.Column)} ASC)"));

            foreach (var statement in statements)
            {
                if (!ExecuteDDLOperation(this.Connection, transaction, statement))
                {
                    transaction.Rollback();
                    return false;
                }
            }
            transaction.Commit();
            GenerateSchema();
            return true;
        }

        /// <summary>
        /// A SQLite file carries no user permissions: whoever can open it can do everything
        /// </summary>
        public override Permissions GetUserConnectionPermissions()
        {
            return Permissions.CreatePermissionSetWithAll();
        }

        public override double GetDatabaseSize()
        {
            var pages = this.ExecuteScalar<long>(this.Connection, "PRAGMA page_count");
            var pageSize = this.ExecuteScalar<long>(this.Connection, "PRAGMA page_size");
            return pages * pageSize / 1024.0;
        }

        public override bool VerfiyIntegrity(IDbConnection conn)
        {
            return this.ExecuteScalar<string>(conn, "PRAGMA integrity_check") == "ok";
        }
    }
}
