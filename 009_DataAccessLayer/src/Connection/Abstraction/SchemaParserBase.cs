/*
 * Shared base for the schema parsers: holds the Schema they fill and declares the two type-mapping
 * methods each provider supplies.
 */
using DataAccessLayer.Models.Schema;
using System.Collections.Generic;
using System.Data;

namespace DataAccessLayer.Connection.Abstraction
{
    public abstract class SchemaParserBase
    {
        public Schema Schema { get; set; }
        public abstract string DatatypeToString(SQLDatatypes type);

        /// <summary>
        /// Turns each DataRow into a DataObject with one pair per column name, so callers read
        /// values by metadata column name; null cells arrive as DBNull.Value, and an empty table
        /// gives an empty list.
        /// </summary>
        protected List<DataObject> ParseDatatable(DataTable table)
        {
            var dataObjects = new List<DataObject>();
            foreach(DataRow row in table.Rows)
            {
                var rv = new DataObject();
                foreach (DataColumn col in table.Columns)
                {                                        
                    rv.AddPair(col.ColumnName, row[col]);
                }
                dataObjects.Add(rv);
            }
            return dataObjects;
        }
        public abstract SQLDatatypes ParseDataTypes(string dataType);
    }
}
