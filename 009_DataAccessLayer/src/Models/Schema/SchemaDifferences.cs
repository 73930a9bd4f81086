/*
 * Compares two schemas and records what changed from the first to the second. It finds tables and
 * indexes present on only one side and, for tables on both sides, columns present on only one
 * side. The constructor runs the three comparisons in order, and the column lists must exist
 * before the column pass adds to them. Table and index results are deferred LINQ queries over the
 * stored schemas, evaluated each time they are read, while column changes are captured into lists
 * at construction. Callers then read added or removed items by kind, with primary-key indexes kept
 * apart from other indexes.
 */
using DataAccessLayer.Extensions;
using System.Collections.Generic;
using System.Linq;

namespace DataAccessLayer.Models.Schema
{
    public class SchemaDifferences
    {
        public IEnumerable<Table> AddedTables { get; set; }
        public IEnumerable<Table> RemovedTables { get; set; }
        private IEnumerable<Index> AddedIndexes { get; set; }
        private IEnumerable<Index> RemovedIndexes { get; set; }
        private List<Tuple<string, Column>> AddedTableColumns { get; set; }
        private List<Tuple<string, Column>> RemovedTableColumns { get; set; }
        private Schema From { get; set; }
        private Schema To { get; set; }

        public SchemaDifferences(Schema from, Schema to)
        {
            this.From = from;
            this.To = to;

            this.AddedTableColumns = new List<Tuple<string, Column>>();
            this.RemovedTableColumns = new List<Tuple<string, Column>>();

            this.DetermineTableChanges();
            this.DetermineTableColumnChanges();
            this.DetermineIndexChanges();
        }

        /// <summary>
        /// Yields one table name per added column, so a table that gained two columns appears
        /// twice.
        /// </summary>
        public IEnumerable<string> GetTablesWithAddedColumns()
        {
            return this.AddedTableColumns.Select(x => x.Item1);
        }

        public IEnumerable<string> GetTablesWithRemovedColumns()
        {
            return this.RemovedTableColumns.Select(x => x.Item1);
        }

        public IEnumerable<Column> GetAddedColumnsForTable(string tableName)
        {
            return this.AddedTableColumns.Where(x => x.Item1 == tableName).Select(x => x.Item2);
        }

        public IEnumerable<Column> GetRemovedColumnsForTable(string tableName)
        {
            return this.RemovedTableColumns.Where(x => x.Item1 == tableName).Select(x => x.Item2);
        }

        public Index GetPrimaryKeyForAddedTable(string tableName)
        {
            // Searches every added index on the named table, not only the indexes of added tables,
            // and returns the first primary key or the default when none matches.
            return this.AddedIndexes.Where(x => x.Table == tableName && x.IsPrimaryKey()).FirstOrDefault();
        }

        public IEnumerable<Index> GetAddedIndexes()
        {
            // Primary keys are filtered out here and are reached through
            // GetPrimaryKeyForAddedTable instead.
            return this.AddedIndexes.Where(x => !x.IsPrimaryKey());
        }

        public IEnumerable<Index> GetRemovedIndexes()
        {
            return this.RemovedIndexes.Where(x => !x.IsPrimaryKey());
        }

        /// <summary>
        /// Index changes are counted before the primary-key filter, so a lone added primary key
        /// still makes this true even though GetAddedIndexes is empty.
        /// </summary>
        public bool SchemaRequiresChange()
        {
            bool tables = this.AddedTables.Count() != 0 || this.RemovedTables.Count() != 0;
            bool columns = (this.AddedTableColumns.Count != 0) || (this.RemovedTableColumns.Count != 0);
            bool indexes = this.AddedIndexes.Count() != 0 || this.RemovedIndexes.Count() != 0;

            return tables || indexes || columns;
        }

        /// <summary>
        /// Matches tables by name only. For example, From {A, B} and To {B, C} give removed A and
        /// added C, and B is left to the column pass.
        /// </summary>
        private void DetermineTableChanges()
        {
            // Get all the tables from each of the schema's.
            IEnumerable<string> FromTables = From.GetAllTableNames();
            IEnumerable<string> ToTables = To.GetAllTableNames();

            // Determine which tables are missing and which were added over those two schemas
            IEnumerable<string> missingTables = FromTables.Where(x => !ToTables.Contains(x));
            IEnumerable<string> addedTables = ToTables.Where(x => !FromTables.Contains(x));

            this.RemovedTables = From.Tables.Values.Where(x => missingTables.Contains(x.Name));
            this.AddedTables = To.Tables.Values.Where(x => addedTables.Contains(x.Name));
        }

        private void DetermineTableColumnChanges()
        {
            // Get all the tables from each of the schema's.
            IEnumerable<string> FromTables = From.GetAllTableNames();
            IEnumerable<string> ToTables = To.GetAllTableNames();

            // Determine which tables are in both lists
            foreach (string tableName in FromTables.Where(x => ToTables.Contains(x)))
            {
                Table fromTable = this.From.GetTableByName(tableName);
                Table toTable = this.To.GetTableByName(tableName);

                // For each column in the fromTable, if it does not exist in the toTable, we should add it to a "removed"
                // list of columns.
                foreach (Column c in fromTable.Columns)
                {
                    // Columns match by name only, so a column whose type changed under the same
                    // name is not reported. For example, Logs {Id, Msg} to Logs {Id, Text} gives
                    // removed Msg and added Text.
                    if (toTable.ContainsColumn(c.Name) == false)
                    {
                        this.RemovedTableColumns.Add(new Tuple<string, Column>(tableName, c));
                    }
                }

                // For the other half, iterate through the "toTable", and determine if there's any new columns. Add those to the added column list.
                foreach (Column c in toTable.Columns)
                {
                    if (fromTable.ContainsColumn(c.Name) == false)
                    {
                        this.AddedTableColumns.Add(new Tuple<string, Column>(tableName, c));
                    }
                }
            }
        }

        /// <summary>
        /// Indexes are matched by GetArtificialName on each side, so two indexes with equal
        /// artificial names count as unchanged.
        /// </summary>
        private void DetermineIndexChanges()
        {
            // Get all the indexes from the FROM and TO schemas by artificial name
            IEnumerable<string> FromIndexes = this.From.Indexes.Values.Select(x => x.GetArtificialName());
            IEnumerable<string> ToIndexes = this.To.Indexes.Values.Select(x => x.GetArtificialName());

            IEnumerable<string> missingIndexes = FromIndexes.Where(x => !ToIndexes.Contains(x));
            IEnumerable<string> addedIndexes = ToIndexes.Where(x => !FromIndexes.Contains(x));

            this.RemovedIndexes = From.Indexes.Values.Where(x => missingIndexes.Contains(x.GetArtificialName()));
            this.AddedIndexes = To.Indexes.Values.Where(x => addedIndexes.Contains(x.GetArtificialName()));
        }
    }
}
