using DataAccessLayer.Models.Schema;

namespace DataAccessLayer.Connection.Abstraction
{
    public interface ISchemaParser
    {
        /// <summary>
        /// The schema object compiled into
        /// </summary>
        DataAccessLayer.Models.Schema.Schema Schema { get; set; }

        /// <summary>
        /// Performs a datasource query that returns the current schema state and the results are pushed into the schema object internally
        /// </summary>
        void GenerateSchema();

        /// <summary>
        /// Converts a datatype to a string that can be used with DDL / DML or wherever datatypes are required
        /// </summary>
        string DatatypeToString(SQLDatatypes type);

        /// <summary>
        /// Takes a DDL / external source datatype and converts it to a Unified Schema DataType, required for compare / copy operations
        /// </summary>
        SQLDatatypes ParseDataTypes(string dataType);
    }
}
