using DataAccessLayer.Models.Schema;
using log4net;
using System;
using System.Data;
using System.Linq;
using System.Reflection;

namespace DataAccessLayer.Connection.Abstraction
{
    /// <summary>
    /// Translates schema operations (tables, columns, indexes, keys) into one provider's DDL, over one connection
    /// </summary>
    public abstract class DBOpTranslatorBase : SQLRepository
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private static readonly PermissionType[] RequiredPermissions =
        {
            PermissionType.CreateTable, PermissionType.AlterTable, PermissionType.CreateIndex,
            PermissionType.Select, PermissionType.Insert, PermissionType.Update, PermissionType.Delete
        };

        /// <summary>
        /// Provider name, as the connection factory knows it
        /// </summary>
        public abstract string Provider { get; }

        public IDbConnection Connection { get; private set; }

        /// <summary>
        /// Parser holding the current schema of the connection
        /// </summary>
        public ISchemaParser TableParser { get; protected set; }

        public Schema Schema
        {
            get { return TableParser?.Schema; }
        }

        /// <summary>
        /// Schema being created or resolved to; its foreign keys go into new tables
        /// </summary>
        protected Schema TargetSchema { get; private set; }

        public void SetConnection(IDbConnection conn)
        {
            Connection = conn;
            GenerateSchema();
        }

        public abstract void GenerateSchema();

        public abstract bool CreateTable(Table table, Index primarykey = null);

        public abstract bool AddColumn(Table sourceTable, Column column);

        public abstract bool RemoveColumn(Table sourceTable, string columnName);

        public abstract bool AlterColumn(Table sourceTable, Column column);

        public abstract bool DeleteTable(Table table);

        public abstract bool RenameTable(Table targetTable, string newName);

        public abstract bool CopyTable(Table sourceTable, string targetName);

        public abstract bool CreateIndex(Index index);

        public abstract bool DeleteIndex(Index index);

        public abstract bool CreatePrimaryKey(Table table, Index primary);

        public abstract Permissions GetUserConnectionPermissions();

        /// <summary>
        /// Size of the database in KB
        /// </summary>
        public abstract double GetDatabaseSize();

        /// <summary>
        /// Checks the underlying store is not corrupt
        /// </summary>
        public virtual bool VerfiyIntegrity(IDbConnection conn)
        {
            return conn.State == ConnectionState.Open;
        }

        public bool HasCorrectPermissions()
        {
            var permissions = GetUserConnectionPermissions();
            return RequiredPermissions.All(permissions.HasPermission);
        }

        /// <summary>
        /// Runs one DDL statement on the connection and re-reads the schema after it
        /// </summary>
        protected bool ExecuteOperation(string sql)
        {
            var result = ExecuteDDLOperation(Connection, null, sql);
            if (result)
            {
                GenerateSchema();
            }
            return result;
        }

        /// <summary>
        /// Creates every table (with its primary key) and index of the schema that the connection does not hold yet
        /// </summary>
        public bool CreateSchema(Schema schema)
        {
            TargetSchema = schema;
            var result = true;
            foreach (var table in schema.Tables.Values.Where(t => !Schema.ContainsTable(t.Name)).ToList())
            {
                result &= CreateTable(table, schema.GetPrimaryKeyForTable(table.Name));
            }
            var existing = Schema.GetAllIndexes().Select(i => i.Name).ToList();
            foreach (var index in schema.GetAllIndexes().Where(i => !existing.Contains(i.Name)).ToList())
            {
                result &= CreateIndex(index);
            }
            return result;
        }

        /// <summary>
        /// Changes the connection's schema into newSchema: missing tables are created, columns and indexes added or
        /// removed; tables that newSchema does not name are kept with their rows
        /// </summary>
        public bool ResolveSchemaToNewSchema(Schema newSchema)
        {
            TargetSchema = newSchema;
            try
            {
                var result = true;
                var diff = new SchemaDifferences(Schema, newSchema);
                foreach (var table in diff.AddedTables.ToList())
                {
                    result &= CreateTable(table, newSchema.GetPrimaryKeyForTable(table.Name));
                }
                foreach (var tableName in diff.GetTablesWithRemovedColumns().Distinct().ToList())
                {
                    foreach (var column in diff.GetRemovedColumnsForTable(tableName).ToList())
                    {
                        result &= RemoveColumn(Schema.GetTableByName(tableName), column.Name);
                    }
                }
                foreach (var tableName in diff.GetTablesWithAddedColumns().Distinct().ToList())
                {
                    foreach (var column in diff.GetAddedColumnsForTable(tableName).ToList())
                    {
                        result &= AddColumn(Schema.GetTableByName(tableName), column);
                    }
                }

                diff = new SchemaDifferences(Schema, newSchema);
                foreach (var index in diff.GetRemovedIndexes().ToList())
                {
                    result &= DeleteIndex(index);
                }
                foreach (var index in diff.GetAddedIndexes().ToList())
                {
                    result &= CreateIndex(index);
                }
                return result;
            }
            catch (Exception ex)
            {
                Log.Error("Schema could not be resolved: " + ex);
                return false;
            }
        }
    }
}
