/*
 * Turns schema changes for SQL Server into T-SQL text and runs it through the base class's
 * execution helpers, returning their success flag. GenerateSchema must run first on an open
 * SqlConnection: it builds the SQLServerSchemaParser that supplies type names through TableParser,
 * and the existence checks consult Schema before any statement is built. Every table, column and
 * index name passes through QuoteName before it goes into the SQL text. The class also reads the
 * caller's server and database permissions and the database size.
 */
using DataAccessLayer.Connection.Abstraction.Translators.DTO;
using DataAccessLayer.Exceptions.Connection;
using DataAccessLayer.Exceptions.Connection.Abstraction;
using DataAccessLayer.Extensions;
using DataAccessLayer.Models.Permissions;
using DataAccessLayer.Models.Schema;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Text;

namespace DataAccessLayer.Connection.Abstraction
{
    public class SQLServerOPTranslator : DBOpTranslatorBase
    {
        public override string Provider
        {
            get { return "SQLServer"; }
        }

        public SQLServerOPTranslator()
        {

        }
        public SQLServerOPTranslator(IDbConnection conn)
        {
            SetConnection(conn);
        }      

        public override void GenerateSchema()
        {
            // The as-cast yields null for any other IDbConnection type, which is rejected with the
            // same exception type used for a closed connection.
            var conn = this.Connection as SqlConnection;

            if (conn == null)
            {
                throw new InvalidConnectionTypeException("Connection type is invalid for this translator");
            }

            if (!conn.IsOpen())
            {
                throw new InvalidConnectionTypeException("Connection is not open, tables cannot be generated");
            }

            // The parser's constructor reads the whole schema from the connection right away, so
            // this call costs one full round of metadata queries.
            this.TableParser = new SQLServerSchemaParser(conn);
        }

        /// <summary>
        /// SqlCommandBuilder.QuoteIdentifier wraps the name in square brackets and doubles any
        /// closing bracket inside it, so a]b becomes [a]]b]; a builder is created and disposed for
        /// each call.
        /// </summary>
        private static string QuoteName(string name)
        {
            using (var builder = new SqlCommandBuilder())
            {
                return builder.QuoteIdentifier(name);
            }
        }

        /// <summary>
        /// For a table Users with columns Id and Name and a PrimaryAuto key PK on Id, the text is
        /// CREATE TABLE [Users] (, then [Id] INT IDENTITY CONSTRAINT [PK] PRIMARY KEY, a comma,
        /// [Name] NVARCHAR(MAX), and the closing parenthesis. Only the column whose name equals
        /// primarykey.Column gets the constraint.
        /// </summary>
        public override bool CreateTable(Table table, Index primarykey = null)
        {
            if (this.Schema.ContainsTable(table.Name))
            {
                throw new SchemaObjectArgument($"Table {table.Name} already exists");
            }

            StringBuilder build = new StringBuilder();
            build.AppendLine($"CREATE TABLE {QuoteName(table.Name)} ");
            build.Append("(");
            foreach (Column col in table.Columns)
            {
                build.AppendLine($"{QuoteName(col.Name)} {TableParser.DatatypeToString(col.DataType)} ");
                if (primarykey != null && primarykey.Column == col.Name)
                {
                    if (primarykey.ConstraintType == Index.IndexType.PrimaryAuto)
                    {
                        build.Append($"IDENTITY CONSTRAINT {QuoteName(primarykey.Name)} PRIMARY KEY");
                    }
                    else
                    {
                        build.Append($"CONSTRAINT {QuoteName(primarykey.Name)} PRIMARY KEY");
                    }

                }
                // The separator is skipped for the element equal to Columns.Last(), so no comma
                // comes before the closing parenthesis.
                if (col != table.Columns.Last())
                {
                    build.Append(",");
                }
            }
            build.Append(")");

            return ExecuteOperation(build.ToString());
        }

        /// <summary>
        /// The duplicate check uses the in-memory Table passed in, not the live database.
        /// </summary>
        public override bool AddColumn(Table sourceTable, Column column)
        {
            if (sourceTable.ContainsColumn(column.Name))
            {
                throw new SchemaObjectArgument($"Table {sourceTable.Name} already contains a column named {column.Name}");
            }
            StringBuilder build = new StringBuilder();
            build.AppendLine($"ALTER TABLE {QuoteName(sourceTable.Name)} ADD {QuoteName(column.Name)} {TableParser.DatatypeToString(column.DataType)}");

            return ExecuteOperation(build.ToString());
        }

        /// <summary>
        /// Requires the column to exist in the given Table, else throws SchemaObjectNotFound with
        /// the table and column names.
        /// </summary>
        public override bool RemoveColumn(Table sourceTable, string columnName)
        {
            if (!sourceTable.ContainsColumn(columnName))
            {
                throw new SchemaObjectNotFound(sourceTable.Name, columnName);
            }
            StringBuilder build = new StringBuilder();
            build.AppendLine($"ALTER TABLE {QuoteName(sourceTable.Name)} DROP COLUMN {QuoteName(columnName)}");

            return ExecuteOperation(build.ToString());
        }

        public override bool AlterColumn(Table sourceTable, Column column)
        {
            if (!sourceTable.ContainsColumn(column.Name))
            {
                throw new SchemaObjectNotFound(sourceTable.Name, column.Name);
            }
            StringBuilder build = new StringBuilder();
            build.AppendLine($"ALTER TABLE {QuoteName(sourceTable.Name)} ALTER COLUMN {QuoteName(column.Name)} {TableParser.DatatypeToString(column.DataType)}");

            return ExecuteOperation(build.ToString());
        }
        /// <summary>
        /// Refuses tables not present in Schema, then issues DROP TABLE with the quoted name.
        /// </summary>
        public override bool DeleteTable(Table table)
        {
            if (!this.Schema.ContainsTable(table.Name))
            {
                throw new SchemaObjectArgument($"Table {table.Name} already does not exist");
            }
            StringBuilder build = new StringBuilder();
            build.AppendLine($"DROP TABLE {QuoteName(table.Name)}");

            return ExecuteOperation(build.ToString());
        }

        /// <summary>
        /// Both names are checked against Schema first: the source must exist and the new name must
        /// be free.
        /// </summary>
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

            // sp_rename gets its arguments as the named parameters objname and newname from the
            // anonymous object, so the names travel as parameter values instead of being quoted
            // into the SQL text.
            return ExecuteStoredProcedure(this.Connection, "sp_rename", new { objname = targetTable.Name, newname = newName });

        }

        /// <summary>
        /// SELECT INTO creates the target table from the source's columns and copies all rows in
        /// one statement; no Schema check is made here.
        /// </summary>
        public override bool CopyTable(Table sourceTable, string targetName)
        {
            StringBuilder build = new StringBuilder();
            build.AppendLine($"SELECT * INTO {QuoteName(targetName)} FROM {QuoteName(sourceTable.Name)}");

            return ExecuteOperation(build.ToString());
        }

        public override bool CreateIndex(Index index)
        {
            if (index.IsPrimaryKey())
            {
                throw new InvalidConstraintException("Index is of type primary key and cannot be used with CreateIndex");
            }

            StringBuilder build = new StringBuilder();
            // Produces a single-column ascending index; for a non-unique index the empty string
            // leaves two spaces between CREATE and INDEX, which SQL Server accepts.
            build.AppendLine($"CREATE {((index.IsUnique()) ? "UNIQUE": string.Empty)} INDEX {QuoteName(index.Name)} ON {QuoteName(index.Table)} ({QuoteName(index.Column)} ASC)");

            return ExecuteOperation(build.ToString());
        }

        /// <summary>
        /// As in CreateIndex, primary-key indexes are refused; any other index is dropped by name
        /// on its table.
        /// </summary>
        public override bool DeleteIndex(Index index)
        {
            if (index.IsPrimaryKey())
            {
                throw new InvalidConstraintException("Index is of type primary key and cannot be used with DeleteIndex");
            }
            StringBuilder build = new StringBuilder();
            build.AppendLine($"DROP INDEX {QuoteName(index.Name)} ON {QuoteName(index.Table)}");

            return ExecuteOperation(build.ToString());
        }

        /// <summary>
        /// Adds the key in two statements inside one transaction, so either both take effect or
        /// neither does.
        /// </summary>
        public override bool CreatePrimaryKey(Table table,Index primary)
        {

            if (!primary.IsPrimaryKey())
            {
                throw new InvalidConstraintException("Index is not of type primary key and cannot be used with CreateIndex");
            }

            // A null transaction from StartTrans becomes a TransactionFailure before any SQL runs.
            var transaction = StartTrans(this.Connection);
            if(transaction == null)
            {
                throw new TransactionFailure("Transaction could not be created");
            }

            var col = table.GetColumnByName(primary.Column);

            StringBuilder build = new StringBuilder();
            // SQL Server refuses a primary key on a nullable column, so the column is first
            // altered to NOT NULL while keeping its current type.
            build.AppendLine($"ALTER TABLE {QuoteName(table.Name)} ALTER COLUMN {QuoteName(primary.Column)} {TableParser.DatatypeToString(col.DataType)} NOT NULL");

            StringBuilder build2 = new StringBuilder();
            build2.AppendLine($"ALTER TABLE {QuoteName(primary.Table)} ADD CONSTRAINT {QuoteName(primary.Name)} PRIMARY KEY ({QuoteName(primary.Column)} ASC)");

            // The && short-circuits: if the NOT NULL change fails the constraint is never
            // attempted, and any failure rolls back the transaction and returns false.
            if (ExecuteDDLOperation(this.Connection, transaction, build.ToString()) && ExecuteDDLOperation(this.Connection, transaction, build2.ToString()))
            {
                transaction.Commit();
                return true;
            }
            else
            {
                transaction.Rollback();
                return false;
            }
        }

        public override Permissions GetUserConnectionPermissions()
        {
            Permissions rv = new Permissions();

            // fn_my_permissions with a NULL securable lists the caller's effective permissions at
            // server scope and in the current database; UNION drops repeated name and level pairs.
            string query = @"SELECT permission_name as 'Name', entity_name as 'Level' FROM fn_my_permissions(NULL, 'SERVER')
                            UNION 
                           SELECT permission_name, entity_name FROM fn_my_permissions (NULL, 'DATABASE')
                            order by entity_name asc";

            var perms = this.ExecuteQuery<Claim>(this.Connection, query, null);
            // A null result leaves rv empty, so the caller gets a Permissions with nothing
            // granted.
            if (perms != null)
            {
                foreach (var perm in perms)
                {
                    // Names not listed here are ignored; ALTER grants four permission types at
                    // once, CONTROL only CreateIndex, and three database-level names all map to
                    // CreateDatabase.
                    switch (perm.Name)
                    {
                        case "CREATE TABLE":
                            rv.AddPermission(PermissionType.CreateTable);
                            break;
                        case "ALTER":
                            rv.AddPermission(PermissionType.CreateIndex);
                            rv.AddPermission(PermissionType.DropIndex);
                            rv.AddPermission(PermissionType.DropTable);
                            rv.AddPermission(PermissionType.AlterTable);
                            break;
                        case "SELECT":
                            rv.AddPermission(PermissionType.Select);
                            break;
                        case "INSERT":
                            rv.AddPermission(PermissionType.Insert);
                            break;
                        case "UPDATE":
                            rv.AddPermission(PermissionType.Update);
                            break;
                        case "DELETE":
                            rv.AddPermission(PermissionType.Delete);
                            break;
                        case "CONTROL":
                            rv.AddPermission(PermissionType.CreateIndex);
                            break;
                        case "CREATE DATABASE":
                        case "CREATE ANY DATABASE":
                        case "ALTER ANY DATABASE":
                            rv.AddPermission(PermissionType.CreateDatabase);
                            break;
                        case "VIEW SERVER STATE":
                            rv.AddPermission(PermissionType.ViewState);
                            break;
                        case "EXECUTE":
                            rv.AddPermission(PermissionType.Execute);
                            break;
                    }
                }
            }
            return rv;
        }
        public override double GetDatabaseSize()
        {
            var query = "EXEC sp_spaceused";

            // Only the first row of sp_spaceused is read, because the loop returns on its first
            // pass; when no row comes back the result is 0.
            var size = this.ExecuteQuery<SQLServerSize>(this.Connection, query, null);
            foreach (var s in size)
            {
                return s.SizeToKB();
            }
            return 0;
        }
    }
}
